' Calls a remote SOAP web service over HTTP for the rest of the program. Each public Function puts
' its arguments into an object array and passes them to the inherited Invoke. Invoke serializes a
' document/literal wrapped request, posts it to Url, and returns the response parts as an object
' array, which the function casts back to its declared type. Every operation also has two Async
' overloads that start the same request without blocking, and a private callback that turns the
' base class's InvokeCompletedEventArgs into a typed Completed event. The constructor reads the
' endpoint from application settings. The shadowed Url and UseDefaultCredentials properties share
' one flag, and that flag decides whether moving away from a localhost endpoint switches default
' credentials off again.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

''' <summary>
''' The attributes bind the class to the SOAP binding named WSAPISoap, make the debugger step over
''' its members, and mark it as plain code so the designer does not open it as a component surface.
''' Serialization, HTTP transport, SOAP fault handling and the Timeout and Credentials settings all
''' come from SoapHttpClientProtocol. The class itself only maps typed methods onto Invoke and
''' InvokeAsync.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3190.0")>
<System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Web.Services.WebServiceBindingAttribute(Name:="WSAPISoap", [Namespace]:="http://tempuri.org/")>
Public Class WSAPI
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

    ''' <summary>
    ''' There is one SendOrPostCallback per operation. It stays Nothing until that operation's first
    ''' Async call on this instance and is reused for every later call. The base class posts each
    ''' finished asynchronous call through the delegate it was handed, so the field only caches a
    ''' pointer to the matching private On...OperationCompleted method and holds no per-call data.
    ''' </summary>
    Private PasswordHashExistsOperationCompleted As System.Threading.SendOrPostCallback

    Private AddUserPasswordHashOperationCompleted As System.Threading.SendOrPostCallback

    Private GetServerVersionOperationCompleted As System.Threading.SendOrPostCallback

    Private AuthenticateUserOperationCompleted As System.Threading.SendOrPostCallback

    Private AuthenticateRadiusUserOperationCompleted As System.Threading.SendOrPostCallback

    Private AuthenticateUserAdPasswordlessOperationCompleted As System.Threading.SendOrPostCallback

    Private VerifyTransactionOperationCompleted As System.Threading.SendOrPostCallback

    Private WebPortalVerifyOTPOperationCompleted As System.Threading.SendOrPostCallback

    Private SendRealTimeTokenOperationCompleted As System.Threading.SendOrPostCallback

    Private SendRealTimeTokenbyProductOperationCompleted As System.Threading.SendOrPostCallback

    ''' <summary>
    ''' This is the cached callback for the only operation whose completion results carry ByRef
    ''' arrays back from the service as well as a return value.
    ''' </summary>
    Private SendPresendTokenOperationCompleted As System.Threading.SendOrPostCallback

    Private GetUserStatusOperationCompleted As System.Threading.SendOrPostCallback

    Private PinPhraseAddQuestionOperationCompleted As System.Threading.SendOrPostCallback

    Private PinPhraseEditQuestionOperationCompleted As System.Threading.SendOrPostCallback

    Private PinPhraseRemoveQuestionOperationCompleted As System.Threading.SendOrPostCallback

    Private TokenHardwareAddOperationCompleted As System.Threading.SendOrPostCallback

    Private TokenHardwareRemoveOperationCompleted As System.Threading.SendOrPostCallback

    Private TokenHardwareEnabledOperationCompleted As System.Threading.SendOrPostCallback

    Private PinGridChangeMIPOperationCompleted As System.Threading.SendOrPostCallback

    Private PinGridProvisionOperationCompleted As System.Threading.SendOrPostCallback

    Private PinPhraseProvisionOperationCompleted As System.Threading.SendOrPostCallback

    Private PinPassProvisionOperationCompleted As System.Threading.SendOrPostCallback

    Private SetOnlineVaultAdPasswordOperationCompleted As System.Threading.SendOrPostCallback

    Private SetADpasswordOperationCompleted As System.Threading.SendOrPostCallback

    Private SendTokenOperationCompleted As System.Threading.SendOrPostCallback

    Private SendHTMLPinGridLetterOperationCompleted As System.Threading.SendOrPostCallback

    Private SendHTMLPinPhraseLetterOperationCompleted As System.Threading.SendOrPostCallback

    Private SendHTMLPinPassLetterOperationCompleted As System.Threading.SendOrPostCallback

    Private PinGridGenerateMIPOperationCompleted As System.Threading.SendOrPostCallback

    Private PinPhraseGenerateCodewordOperationCompleted As System.Threading.SendOrPostCallback

    Private PinPassGeneratePINOperationCompleted As System.Threading.SendOrPostCallback

    Private EnablePinGridOperationCompleted As System.Threading.SendOrPostCallback

    Private EnablePinPhraseOperationCompleted As System.Threading.SendOrPostCallback

    Private EnablePinPassOperationCompleted As System.Threading.SendOrPostCallback

    Private DisablePinGridOperationCompleted As System.Threading.SendOrPostCallback

    Private DisablePinPhraseOperationCompleted As System.Threading.SendOrPostCallback

    Private DisablePinPassOperationCompleted As System.Threading.SendOrPostCallback

    Private GenerateNewUserSeedOperationCompleted As System.Threading.SendOrPostCallback

    Private EnableEmergencyOverrideOperationCompleted As System.Threading.SendOrPostCallback

    Private DisableEmergencyOverrideOperationCompleted As System.Threading.SendOrPostCallback

    Private DeleteUserOperationCompleted As System.Threading.SendOrPostCallback

    Private GetRealmsOperationCompleted As System.Threading.SendOrPostCallback

    Private RealmExistsOperationCompleted As System.Threading.SendOrPostCallback

    Private CreateUserOperationCompleted As System.Threading.SendOrPostCallback

    Private CreateUserExOperationCompleted As System.Threading.SendOrPostCallback

    Private GetSettingsPropertyOperationCompleted As System.Threading.SendOrPostCallback

    Private GetGlobalSettingsOperationCompleted As System.Threading.SendOrPostCallback

    Private GetUserOperationCompleted As System.Threading.SendOrPostCallback

    Private GetUserPropertyOperationCompleted As System.Threading.SendOrPostCallback

    Private SetSettingsPropertyOperationCompleted As System.Threading.SendOrPostCallback

    Private SetUserPropertyOperationCompleted As System.Threading.SendOrPostCallback

    Private GetPasswordPolicySettingsOperationCompleted As System.Threading.SendOrPostCallback

    Private CheckPasswordAgainstPolicyOperationCompleted As System.Threading.SendOrPostCallback

    ''' <summary>
    ''' Records whether the current UseDefaultCredentials value counts as deliberate. The
    ''' constructor sets it True for a non-local endpoint, and any assignment through the shadowed
    ''' property sets it True. It stays False only after the constructor itself switched credentials
    ''' on for a localhost endpoint. The Url setter reads it to decide whether it may undo that
    ''' automatic choice.
    ''' </summary>
    Private useDefaultCredentialsSetExplicitly As Boolean

    ''' <summary>
    ''' Builds a proxy whose endpoint is the application's default setting for this service. For a
    ''' localhost endpoint on port 1024 or above, the default credentials of the running process are
    ''' sent with each request. For any other endpoint the base default is left in place and treated
    ''' as fixed.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' Assigning through Me.Url runs the shadowed setter below. The base URL has not been set
        ' yet, so that setter's first condition is not met and no credential change happens during
        ' construction.
        Me.Url = My.MySettings.Default.AuthRad_com_dratanordemo_dc_WSAPI
        ' This uses the same test as the Url setter. A host of localhost with port 8080 passes,
        ' while localhost on the default http port 80 does not.
        If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
            ' The order of this line and the next matters. The shadowed UseDefaultCredentials
            ' setter also sets the explicit flag to True, so the flag has to be cleared
            ' afterwards. Clearing it records that credentials were switched on automatically and
            ' may be switched off again by the Url setter.
            Me.UseDefaultCredentials = true
            Me.useDefaultCredentialsSetExplicitly = false
        Else
            ' For every other endpoint the current credential setting counts as explicit, so later
            ' Url changes never touch UseDefaultCredentials on this instance.
            Me.useDefaultCredentialsSetExplicitly = true
        End If
    End Sub

    ''' <summary>
    ''' Shadows the base Url so that changing the endpoint can also revoke credentials that were
    ''' turned on automatically. Because it shadows rather than overrides, code holding the proxy
    ''' through a base-typed reference such as SoapHttpClientProtocol calls the base property and
    ''' skips this logic.
    ''' </summary>
    Public Shadows Property Url() As String
        Get
            Return MyBase.Url
        End Get
        Set
            ' Default credentials are cleared only when all three conditions hold: the current
            ' endpoint is local, nobody set credentials explicitly, and the new endpoint is not
            ' local. Moving from localhost port 8080 to a remote host turns UseDefaultCredentials
            ' off. Moving between two localhost ports, or moving after a caller assigned
            ' UseDefaultCredentials, leaves it unchanged. AndAlso short-circuits, so the new value
            ' is only parsed when the first two conditions hold.
            If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                        AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                        AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                ' Writes the base property directly so the explicit flag stays False. Going
                ' through Me.UseDefaultCredentials would mark the value as explicit and change
                ' later behaviour.
                MyBase.UseDefaultCredentials = false
            End If
            ' The assignment comes after the check because the check needs the old endpoint, which
            ' it reads from MyBase.Url.
            MyBase.Url = value
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base property only to remember that a caller chose the value. Any assignment
    ''' marks the value explicit, even one that stores the value already held, and stops the Url
    ''' setter from changing it later.
    ''' </summary>
    Public Shadows Property UseDefaultCredentials() As Boolean
        Get
            Return MyBase.UseDefaultCredentials
        End Get
        Set
            MyBase.UseDefaultCredentials = value
            Me.useDefaultCredentialsSetExplicitly = true
        End Set
    End Property

    ''' <summary>
    ''' Each Completed event is raised by the matching private callback after an Async call ends,
    ''' whether the call succeeded, failed or was cancelled. VB creates a hidden backing field named
    ''' after the event with Event appended. The callbacks test that field for Nothing to skip work
    ''' when no handler is attached.
    ''' </summary>
    Public Event PasswordHashExistsCompleted As PasswordHashExistsCompletedEventHandler

    Public Event AddUserPasswordHashCompleted As AddUserPasswordHashCompletedEventHandler

    Public Event GetServerVersionCompleted As GetServerVersionCompletedEventHandler

    Public Event AuthenticateUserCompleted As AuthenticateUserCompletedEventHandler

    Public Event AuthenticateRadiusUserCompleted As AuthenticateRadiusUserCompletedEventHandler

    Public Event AuthenticateUserAdPasswordlessCompleted As AuthenticateUserAdPasswordlessCompletedEventHandler

    Public Event VerifyTransactionCompleted As VerifyTransactionCompletedEventHandler

    Public Event WebPortalVerifyOTPCompleted As WebPortalVerifyOTPCompletedEventHandler

    Public Event SendRealTimeTokenCompleted As SendRealTimeTokenCompletedEventHandler

    Public Event SendRealTimeTokenbyProductCompleted As SendRealTimeTokenbyProductCompletedEventHandler

    Public Event SendPresendTokenCompleted As SendPresendTokenCompletedEventHandler

    Public Event GetUserStatusCompleted As GetUserStatusCompletedEventHandler

    Public Event PinPhraseAddQuestionCompleted As PinPhraseAddQuestionCompletedEventHandler

    Public Event PinPhraseEditQuestionCompleted As PinPhraseEditQuestionCompletedEventHandler

    Public Event PinPhraseRemoveQuestionCompleted As PinPhraseRemoveQuestionCompletedEventHandler

    Public Event TokenHardwareAddCompleted As TokenHardwareAddCompletedEventHandler

    Public Event TokenHardwareRemoveCompleted As TokenHardwareRemoveCompletedEventHandler

    Public Event TokenHardwareEnabledCompleted As TokenHardwareEnabledCompletedEventHandler

    Public Event PinGridChangeMIPCompleted As PinGridChangeMIPCompletedEventHandler

    Public Event PinGridProvisionCompleted As PinGridProvisionCompletedEventHandler

    Public Event PinPhraseProvisionCompleted As PinPhraseProvisionCompletedEventHandler

    Public Event PinPassProvisionCompleted As PinPassProvisionCompletedEventHandler

    Public Event SetOnlineVaultAdPasswordCompleted As SetOnlineVaultAdPasswordCompletedEventHandler

    Public Event SetADpasswordCompleted As SetADpasswordCompletedEventHandler

    Public Event SendTokenCompleted As SendTokenCompletedEventHandler

    Public Event SendHTMLPinGridLetterCompleted As SendHTMLPinGridLetterCompletedEventHandler

    Public Event SendHTMLPinPhraseLetterCompleted As SendHTMLPinPhraseLetterCompletedEventHandler

    Public Event SendHTMLPinPassLetterCompleted As SendHTMLPinPassLetterCompletedEventHandler

    Public Event PinGridGenerateMIPCompleted As PinGridGenerateMIPCompletedEventHandler

    Public Event PinPhraseGenerateCodewordCompleted As PinPhraseGenerateCodewordCompletedEventHandler

    Public Event PinPassGeneratePINCompleted As PinPassGeneratePINCompletedEventHandler

    Public Event EnablePinGridCompleted As EnablePinGridCompletedEventHandler

    Public Event EnablePinPhraseCompleted As EnablePinPhraseCompletedEventHandler

    Public Event EnablePinPassCompleted As EnablePinPassCompletedEventHandler

    Public Event DisablePinGridCompleted As DisablePinGridCompletedEventHandler

    Public Event DisablePinPhraseCompleted As DisablePinPhraseCompletedEventHandler

    Public Event DisablePinPassCompleted As DisablePinPassCompletedEventHandler

    Public Event GenerateNewUserSeedCompleted As GenerateNewUserSeedCompletedEventHandler

    Public Event EnableEmergencyOverrideCompleted As EnableEmergencyOverrideCompletedEventHandler

    Public Event DisableEmergencyOverrideCompleted As DisableEmergencyOverrideCompletedEventHandler

    Public Event DeleteUserCompleted As DeleteUserCompletedEventHandler

    Public Event GetRealmsCompleted As GetRealmsCompletedEventHandler

    Public Event RealmExistsCompleted As RealmExistsCompletedEventHandler

    Public Event CreateUserCompleted As CreateUserCompletedEventHandler

    Public Event CreateUserExCompleted As CreateUserExCompletedEventHandler

    Public Event GetSettingsPropertyCompleted As GetSettingsPropertyCompletedEventHandler

    Public Event GetGlobalSettingsCompleted As GetGlobalSettingsCompletedEventHandler

    Public Event GetUserCompleted As GetUserCompletedEventHandler

    Public Event GetUserPropertyCompleted As GetUserPropertyCompletedEventHandler

    Public Event SetSettingsPropertyCompleted As SetSettingsPropertyCompletedEventHandler

    Public Event SetUserPropertyCompleted As SetUserPropertyCompletedEventHandler

    Public Event GetPasswordPolicySettingsCompleted As GetPasswordPolicySettingsCompletedEventHandler

    Public Event CheckPasswordAgainstPolicyCompleted As CheckPasswordAgainstPolicyCompletedEventHandler

    ''' <summary>
    ''' Synchronous call to the PasswordHashExists operation. The attribute fixes the SOAPAction and
    ''' the request and response namespaces, and selects literal, wrapped encoding. As a result
    ''' md4Hash and dnsDomain become child elements named exactly like the parameters, inside a
    ''' wrapper element named after the operation. Renaming a parameter therefore changes the XML
    ''' the service receives. A SOAP fault or HTTP failure surfaces as an exception from Invoke, not
    ''' as a False result.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/PasswordHashExists", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function PasswordHashExists(ByVal md4Hash As String, ByVal dnsDomain As String) As Boolean
        ' Invoke finds this method by the name string among the class's SOAP-attributed methods,
        ' so the string must stay identical to the method name. The array must list arguments in
        ' signature order. The returned object array holds the return value first and then any
        ' ByRef parameters.
        Dim results() As Object = Me.Invoke("PasswordHashExists", New Object() {md4Hash, dnsDomain})
        ' The response element is deserialized to a Boolean already, so the CType only unboxes it.
        Return CType(results(0), Boolean)
    End Function

    ''' <summary>
    ''' Convenience overload that passes Nothing as userState. The result reaches the caller only
    ''' through PasswordHashExistsCompleted, so a handler must be attached by the time the call
    ''' finishes or the answer is dropped.
    ''' </summary>
    Public Overloads Sub PasswordHashExistsAsync(ByVal md4Hash As String, ByVal dnsDomain As String)
        Me.PasswordHashExistsAsync(md4Hash, dnsDomain, Nothing)
    End Sub

    ''' <summary>
    ''' Starts the request and returns at once. The base class captures the caller's synchronization
    ''' context and later posts the completion through the cached callback on that context, so under
    ''' a UI context the event runs on the UI thread. A non-Nothing userState tags the call for
    ''' CancelAsync and comes back in the event args, so it should differ between calls that are
    ''' outstanding at the same time.
    ''' </summary>
    Public Overloads Sub PasswordHashExistsAsync(ByVal md4Hash As String, ByVal dnsDomain As String, ByVal userState As Object)
        ' The delegate is created here on the first Async call of this operation. On every later
        ' call the field already holds it and this branch is skipped.
        If (Me.PasswordHashExistsOperationCompleted Is Nothing) Then
            Me.PasswordHashExistsOperationCompleted = AddressOf Me.OnPasswordHashExistsOperationCompleted
        End If
        Me.InvokeAsync("PasswordHashExists", New Object() {md4Hash, dnsDomain}, Me.PasswordHashExistsOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' Completion callback that the base class posts with an InvokeCompletedEventArgs. If no
    ''' handler is attached it returns without reading the result, so an error from that call is
    ''' reported nowhere else in this class. Otherwise it copies the raw result array, the error,
    ''' the cancelled flag and the userState into the typed args and raises the event.
    ''' </summary>
    Private Sub OnPasswordHashExistsOperationCompleted(ByVal arg As Object)
        ' Not (x) Is Nothing is the VB form of "x is not Nothing". Here x is the hidden backing
        ' field of PasswordHashExistsCompleted.
        If (Not (Me.PasswordHashExistsCompletedEvent) Is Nothing) Then
            ' The base class hands this callback an InvokeCompletedEventArgs boxed as Object, so
            ' the cast recovers its Results, Error, Cancelled and UserState members.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The raw Results array is passed on unchanged, with the Boolean at index 0 as in the
            ' synchronous path. No conversion happens at this point.
            RaiseEvent PasswordHashExistsCompleted(Me, New PasswordHashExistsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Sends userGuid, md4Hash and dnsDomain, in that order, to the AddUserPasswordHash action and
    ''' returns the Boolean the service reports. Like every synchronous method in this class, it
    ''' blocks the calling thread for the whole HTTP round trip, bounded by the Timeout inherited
    ''' from the base protocol class.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AddUserPasswordHash", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function AddUserPasswordHash(ByVal userGuid As String, ByVal md4Hash As String, ByVal dnsDomain As String) As Boolean
        ' A three-element array. Its order must match the parameter order in the signature,
        ' because the serializer pairs each value with its parameter by position.
        Dim results() As Object = Me.Invoke("AddUserPasswordHash", New Object() {userGuid, md4Hash, dnsDomain})
        Return CType(results(0), Boolean)
    End Function

    Public Overloads Sub AddUserPasswordHashAsync(ByVal userGuid As String, ByVal md4Hash As String, ByVal dnsDomain As String)
        Me.AddUserPasswordHashAsync(userGuid, md4Hash, dnsDomain, Nothing)
    End Sub

    ''' <summary>
    ''' The argument array is built at call time. Reassigning the caller's variables after this
    ''' returns therefore does not affect the request already started.
    ''' </summary>
    Public Overloads Sub AddUserPasswordHashAsync(ByVal userGuid As String, ByVal md4Hash As String, ByVal dnsDomain As String, ByVal userState As Object)
        If (Me.AddUserPasswordHashOperationCompleted Is Nothing) Then
            Me.AddUserPasswordHashOperationCompleted = AddressOf Me.OnAddUserPasswordHashOperationCompleted
        End If
        Me.InvokeAsync("AddUserPasswordHash", New Object() {userGuid, md4Hash, dnsDomain}, Me.AddUserPasswordHashOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' The handler-check rule is the same as for every other operation. Without a subscriber to
    ''' AddUserPasswordHashCompleted, the Boolean answer and any error are discarded.
    ''' </summary>
    Private Sub OnAddUserPasswordHashOperationCompleted(ByVal arg As Object)
        If (Not (Me.AddUserPasswordHashCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent AddUserPasswordHashCompleted(Me, New AddUserPasswordHashCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Operation without parameters, so the request body is an empty wrapper element. The service's
    ''' string comes back as is, with no parsing or formatting applied on this side.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetServerVersion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetServerVersion() As String
        ' New Object(-1) {} is a zero-length array, because an upper bound of -1 gives no
        ' elements. It matches the empty parameter list.
        Dim results() As Object = Me.Invoke("GetServerVersion", New Object(-1) {})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub GetServerVersionAsync()
        Me.GetServerVersionAsync(Nothing)
    End Sub

    ''' <summary>
    ''' userState-only overload. With no call arguments, each invocation sends a fresh empty array.
    ''' </summary>
    Public Overloads Sub GetServerVersionAsync(ByVal userState As Object)
        If (Me.GetServerVersionOperationCompleted Is Nothing) Then
            Me.GetServerVersionOperationCompleted = AddressOf Me.OnGetServerVersionOperationCompleted
        End If
        Me.InvokeAsync("GetServerVersion", New Object(-1) {}, Me.GetServerVersionOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' Raises GetServerVersionCompleted with Results whose index 0 holds the version string.
    ''' </summary>
    Private Sub OnGetServerVersionOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetServerVersionCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetServerVersionCompleted(Me, New GetServerVersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Returns the Integer the service sends for an account name and passcode. What each value
    ''' means is defined by the service; this method only unboxes the first result element. A
    ''' transport or SOAP failure throws instead of returning a value, so callers have to handle
    ''' exceptions separately from the returned codes.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AuthenticateUser", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function AuthenticateUser(ByVal accountName As String, ByVal passcode As String) As Integer
        Dim results() As Object = Me.Invoke("AuthenticateUser", New Object() {accountName, passcode})
        ' No range check is applied, so any Integer the service sends, including zero or a
        ' negative value, is passed straight through.
        Return CType(results(0), Integer)
    End Function

    Public Overloads Sub AuthenticateUserAsync(ByVal accountName As String, ByVal passcode As String)
        Me.AuthenticateUserAsync(accountName, passcode, Nothing)
    End Sub

    ''' <summary>
    ''' Unlike the synchronous form, transport and SOAP failures do not throw here. They arrive
    ''' later in the Error property of the AuthenticateUserCompleted event args.
    ''' </summary>
    Public Overloads Sub AuthenticateUserAsync(ByVal accountName As String, ByVal passcode As String, ByVal userState As Object)
        If (Me.AuthenticateUserOperationCompleted Is Nothing) Then
            Me.AuthenticateUserOperationCompleted = AddressOf Me.OnAuthenticateUserOperationCompleted
        End If
        Me.InvokeAsync("AuthenticateUser", New Object() {accountName, passcode}, Me.AuthenticateUserOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' Runs on the context captured when AuthenticateUserAsync was called, not on the thread that
    ''' received the HTTP response.
    ''' </summary>
    Private Sub OnAuthenticateUserOperationCompleted(ByVal arg As Object)
        If (Not (Me.AuthenticateUserCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent AuthenticateUserCompleted(Me, New AuthenticateUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Same shape as AuthenticateUser with a third element, IPAddress, appended after the passcode.
    ''' The address is sent as the given string, with no parsing or validation on this side.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AuthenticateRadiusUser", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function AuthenticateRadiusUser(ByVal accountName As String, ByVal passcode As String, ByVal IPAddress As String) As Integer
        ' The array order accountName, passcode, IPAddress follows the signature. Inserting a
        ' parameter anywhere but at the end would shift every later value in this array.
        Dim results() As Object = Me.Invoke("AuthenticateRadiusUser", New Object() {accountName, passcode, IPAddress})
        Return CType(results(0), Integer)
    End Function

    Public Overloads Sub AuthenticateRadiusUserAsync(ByVal accountName As String, ByVal passcode As String, ByVal IPAddress As String)
        Me.AuthenticateRadiusUserAsync(accountName, passcode, IPAddress, Nothing)
    End Sub

    ''' <summary>
    ''' Four-argument overload used by the three-argument one. userState only identifies this call
    ''' and is not sent to the service.
    ''' </summary>
    Public Overloads Sub AuthenticateRadiusUserAsync(ByVal accountName As String, ByVal passcode As String, ByVal IPAddress As String, ByVal userState As Object)
        If (Me.AuthenticateRadiusUserOperationCompleted Is Nothing) Then
            Me.AuthenticateRadiusUserOperationCompleted = AddressOf Me.OnAuthenticateRadiusUserOperationCompleted
        End If
        Me.InvokeAsync("AuthenticateRadiusUser", New Object() {accountName, passcode, IPAddress}, Me.AuthenticateRadiusUserOperationCompleted, userState)
    End Sub

    Private Sub OnAuthenticateRadiusUserOperationCompleted(ByVal arg As Object)
        If (Not (Me.AuthenticateRadiusUserCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent AuthenticateRadiusUserCompleted(Me, New AuthenticateRadiusUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Returns a String rather than a status code. base64Cert travels as an ordinary string
    ''' element, so the caller must already have encoded the certificate as base64 text; nothing
    ''' here converts bytes, unlike the seed parameter of SendPresendToken.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/AuthenticateUserAdPasswordless", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function AuthenticateUserAdPasswordless(ByVal accountName As String, ByVal passcode As String, ByVal base64Cert As String) As String
        ' Three elements in signature order. The certificate text is the last child of the wrapper
        ' element.
        Dim results() As Object = Me.Invoke("AuthenticateUserAdPasswordless", New Object() {accountName, passcode, base64Cert})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub AuthenticateUserAdPasswordlessAsync(ByVal accountName As String, ByVal passcode As String, ByVal base64Cert As String)
        Me.AuthenticateUserAdPasswordlessAsync(accountName, passcode, base64Cert, Nothing)
    End Sub

    ''' <summary>
    ''' The certificate string is placed in the argument array as given, so its size adds directly
    ''' to the request body.
    ''' </summary>
    Public Overloads Sub AuthenticateUserAdPasswordlessAsync(ByVal accountName As String, ByVal passcode As String, ByVal base64Cert As String, ByVal userState As Object)
        If (Me.AuthenticateUserAdPasswordlessOperationCompleted Is Nothing) Then
            Me.AuthenticateUserAdPasswordlessOperationCompleted = AddressOf Me.OnAuthenticateUserAdPasswordlessOperationCompleted
        End If
        Me.InvokeAsync("AuthenticateUserAdPasswordless", New Object() {accountName, passcode, base64Cert}, Me.AuthenticateUserAdPasswordlessOperationCompleted, userState)
    End Sub

    Private Sub OnAuthenticateUserAdPasswordlessOperationCompleted(ByVal arg As Object)
        If (Not (Me.AuthenticateUserAdPasswordlessCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent AuthenticateUserAdPasswordlessCompleted(Me, New AuthenticateUserAdPasswordlessCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Three strings in and an Integer out; accountName, passcode and transactionData are sent as
    ''' separate elements. transactionData travels as XML text, and the serializer escapes
    ''' characters such as &lt; and &amp; so they survive the round trip.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/VerifyTransaction", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function VerifyTransaction(ByVal accountName As String, ByVal passcode As String, ByVal transactionData As String) As Integer
        Dim results() As Object = Me.Invoke("VerifyTransaction", New Object() {accountName, passcode, transactionData})
        ' The first result is unboxed to Integer exactly as in AuthenticateUser.
        Return CType(results(0), Integer)
    End Function

    Public Overloads Sub VerifyTransactionAsync(ByVal accountName As String, ByVal passcode As String, ByVal transactionData As String)
        Me.VerifyTransactionAsync(accountName, passcode, transactionData, Nothing)
    End Sub

    ''' <summary>
    ''' The transactionData string is captured in the argument array at the moment the call starts.
    ''' </summary>
    Public Overloads Sub VerifyTransactionAsync(ByVal accountName As String, ByVal passcode As String, ByVal transactionData As String, ByVal userState As Object)
        If (Me.VerifyTransactionOperationCompleted Is Nothing) Then
            Me.VerifyTransactionOperationCompleted = AddressOf Me.OnVerifyTransactionOperationCompleted
        End If
        Me.InvokeAsync("VerifyTransaction", New Object() {accountName, passcode, transactionData}, Me.VerifyTransactionOperationCompleted, userState)
    End Sub

    Private Sub OnVerifyTransactionOperationCompleted(ByVal arg As Object)
        If (Not (Me.VerifyTransactionCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent VerifyTransactionCompleted(Me, New VerifyTransactionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Same two-argument list as AuthenticateUser but with its own SOAPAction and wrapper element.
    ''' The service can therefore tell the two calls apart even though the payload shape is
    ''' identical.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/WebPortalVerifyOTP", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function WebPortalVerifyOTP(ByVal accountName As String, ByVal passcode As String) As Integer
        Dim results() As Object = Me.Invoke("WebPortalVerifyOTP", New Object() {accountName, passcode})
        Return CType(results(0), Integer)
    End Function

    Public Overloads Sub WebPortalVerifyOTPAsync(ByVal accountName As String, ByVal passcode As String)
        Me.WebPortalVerifyOTPAsync(accountName, passcode, Nothing)
    End Sub

    ''' <summary>
    ''' A handler on WebPortalVerifyOTPCompleted reads the Integer from index 0 of the Results
    ''' array.
    ''' </summary>
    Public Overloads Sub WebPortalVerifyOTPAsync(ByVal accountName As String, ByVal passcode As String, ByVal userState As Object)
        If (Me.WebPortalVerifyOTPOperationCompleted Is Nothing) Then
            Me.WebPortalVerifyOTPOperationCompleted = AddressOf Me.OnWebPortalVerifyOTPOperationCompleted
        End If
        Me.InvokeAsync("WebPortalVerifyOTP", New Object() {accountName, passcode}, Me.WebPortalVerifyOTPOperationCompleted, userState)
    End Sub

    Private Sub OnWebPortalVerifyOTPOperationCompleted(ByVal arg As Object)
        If (Not (Me.WebPortalVerifyOTPCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent WebPortalVerifyOTPCompleted(Me, New WebPortalVerifyOTPCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Single-argument call that returns an Integer. The account name is the whole request body.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SendRealTimeToken", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function SendRealTimeToken(ByVal accountName As String) As Integer
        Dim results() As Object = Me.Invoke("SendRealTimeToken", New Object() {accountName})
        Return CType(results(0), Integer)
    End Function

    Public Overloads Sub SendRealTimeTokenAsync(ByVal accountName As String)
        Me.SendRealTimeTokenAsync(accountName, Nothing)
    End Sub

    ''' <summary>
    ''' The argument array has one element, the account name, in the same position as in the
    ''' synchronous call.
    ''' </summary>
    Public Overloads Sub SendRealTimeTokenAsync(ByVal accountName As String, ByVal userState As Object)
        If (Me.SendRealTimeTokenOperationCompleted Is Nothing) Then
            Me.SendRealTimeTokenOperationCompleted = AddressOf Me.OnSendRealTimeTokenOperationCompleted
        End If
        Me.InvokeAsync("SendRealTimeToken", New Object() {accountName}, Me.SendRealTimeTokenOperationCompleted, userState)
    End Sub

    Private Sub OnSendRealTimeTokenOperationCompleted(ByVal arg As Object)
        If (Not (Me.SendRealTimeTokenCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SendRealTimeTokenCompleted(Me, New SendRealTimeTokenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Adds a product value of the ApplicationProviderLibraries enumeration after the account name.
    ''' The XML serializer writes an enum by member name, so a numeric value with no matching member
    ''' cannot be serialized and the call fails with an exception.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SendRealTimeTokenbyProduct", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function SendRealTimeTokenbyProduct(ByVal accountName As String, ByVal product As ApplicationProviderLibraries) As Integer
        ' The enum value is boxed into the argument array and serialized from the parameter's
        ' declared type.
        Dim results() As Object = Me.Invoke("SendRealTimeTokenbyProduct", New Object() {accountName, product})
        Return CType(results(0), Integer)
    End Function

    Public Overloads Sub SendRealTimeTokenbyProductAsync(ByVal accountName As String, ByVal product As ApplicationProviderLibraries)
        Me.SendRealTimeTokenbyProductAsync(accountName, product, Nothing)
    End Sub

    ''' <summary>
    ''' Starts the same request as the synchronous form; an invalid enum value is reported through
    ''' the event's Error instead of thrown here.
    ''' </summary>
    Public Overloads Sub SendRealTimeTokenbyProductAsync(ByVal accountName As String, ByVal product As ApplicationProviderLibraries, ByVal userState As Object)
        If (Me.SendRealTimeTokenbyProductOperationCompleted Is Nothing) Then
            Me.SendRealTimeTokenbyProductOperationCompleted = AddressOf Me.OnSendRealTimeTokenbyProductOperationCompleted
        End If
        Me.InvokeAsync("SendRealTimeTokenbyProduct", New Object() {accountName, product}, Me.SendRealTimeTokenbyProductOperationCompleted, userState)
    End Sub

    Private Sub OnSendRealTimeTokenbyProductOperationCompleted(ByVal arg As Object)
        If (Not (Me.SendRealTimeTokenbyProductCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SendRealTimeTokenbyProductCompleted(Me, New SendRealTimeTokenbyProductCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' The only operation in this class with ByRef parameters. tokenBuffer and SMSRetryQueue go out
    ''' with the request, and the service's versions are written back into the caller's variables
    ''' after the call. seed carries an XmlElement attribute with DataType base64Binary, so its
    ''' bytes travel as base64 text. The return value is a String array.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SendPresendToken", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function SendPresendToken(ByVal product As ApplicationProviderLibraries, ByRef tokenBuffer() As String, ByVal lastLogins() As String, ByVal tokensPerMessage As Integer, ByVal codeLength As Integer, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal seed() As Byte, ByRef SMSRetryQueue() As Date, ByVal delivery As DeliveryMethods, ByVal toAddress As String, ByVal PinPhraseAnswers() As String) As String()
        ' Ten arguments in signature order. The two ByRef arrays go out with the values they hold
        ' on entry.
        Dim results() As Object = Me.Invoke("SendPresendToken", New Object() {product, tokenBuffer, lastLogins, tokensPerMessage, codeLength, seed, SMSRetryQueue, delivery, toAddress, PinPhraseAnswers})
        ' In the response, index 0 is the return value and the ByRef parameters follow in
        ' declaration order, so index 1 is tokenBuffer and index 2 is SMSRetryQueue. The caller's
        ' variables are replaced by whatever the service returned, and both are updated before the
        ' function returns its own result.
        tokenBuffer = CType(results(1), String())
        ' Swapping the indexes on these two lines would fail the casts, because results(1) holds a
        ' String array and results(2) a Date array.
        SMSRetryQueue = CType(results(2), Date())
        Return CType(results(0), String())
    End Function

    ''' <summary>
    ''' The asynchronous overloads take the two arrays ByVal, so the caller's variables are never
    ''' updated. The service's returned arrays are only reachable through the Results array in the
    ''' Completed event args.
    ''' </summary>
    Public Overloads Sub SendPresendTokenAsync(ByVal product As ApplicationProviderLibraries, ByVal tokenBuffer() As String, ByVal lastLogins() As String, ByVal tokensPerMessage As Integer, ByVal codeLength As Integer, ByVal seed() As Byte, ByVal SMSRetryQueue() As Date, ByVal delivery As DeliveryMethods, ByVal toAddress As String, ByVal PinPhraseAnswers() As String)
        Me.SendPresendTokenAsync(product, tokenBuffer, lastLogins, tokensPerMessage, codeLength, seed, SMSRetryQueue, delivery, toAddress, PinPhraseAnswers, Nothing)
    End Sub

    ''' <summary>
    ''' Eleven parameters. The ten service arguments are packed in the same order as the synchronous
    ''' call, followed by userState, which stays on the client.
    ''' </summary>
    Public Overloads Sub SendPresendTokenAsync(ByVal product As ApplicationProviderLibraries, ByVal tokenBuffer() As String, ByVal lastLogins() As String, ByVal tokensPerMessage As Integer, ByVal codeLength As Integer, ByVal seed() As Byte, ByVal SMSRetryQueue() As Date, ByVal delivery As DeliveryMethods, ByVal toAddress As String, ByVal PinPhraseAnswers() As String, ByVal userState As Object)
        If (Me.SendPresendTokenOperationCompleted Is Nothing) Then
            Me.SendPresendTokenOperationCompleted = AddressOf Me.OnSendPresendTokenOperationCompleted
        End If
        Me.InvokeAsync("SendPresendToken", New Object() {product, tokenBuffer, lastLogins, tokensPerMessage, codeLength, seed, SMSRetryQueue, delivery, toAddress, PinPhraseAnswers}, Me.SendPresendTokenOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' Passes the full Results array on. For this operation it has three entries: the returned
    ''' String array at index 0 and the two updated arrays at indexes 1 and 2.
    ''' </summary>
    Private Sub OnSendPresendTokenOperationCompleted(ByVal arg As Object)
        If (Not (Me.SendPresendTokenCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SendPresendTokenCompleted(Me, New SendPresendTokenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Argument order here is product first and accountName second, the reverse of
    ''' SendRealTimeTokenbyProduct. The array at the Invoke call follows this signature, not the
    ''' other operation's.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetUserStatus", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetUserStatus(ByVal product As ApplicationProviderLibraries, ByVal accountName As String) As String
        ' Product is at index 0 of the argument array and the account name at index 1, matching
        ' the element order the service expects.
        Dim results() As Object = Me.Invoke("GetUserStatus", New Object() {product, accountName})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub GetUserStatusAsync(ByVal product As ApplicationProviderLibraries, ByVal accountName As String)
        Me.GetUserStatusAsync(product, accountName, Nothing)
    End Sub

    ''' <summary>
    ''' A handler on GetUserStatusCompleted finds the returned string at index 0 of the raw Results
    ''' array.
    ''' </summary>
    Public Overloads Sub GetUserStatusAsync(ByVal product As ApplicationProviderLibraries, ByVal accountName As String, ByVal userState As Object)
        If (Me.GetUserStatusOperationCompleted Is Nothing) Then
            Me.GetUserStatusOperationCompleted = AddressOf Me.OnGetUserStatusOperationCompleted
        End If
        Me.InvokeAsync("GetUserStatus", New Object() {product, accountName}, Me.GetUserStatusOperationCompleted, userState)
    End Sub

    Private Sub OnGetUserStatusOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetUserStatusCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetUserStatusCompleted(Me, New GetUserStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' One string in and one string out. The question text is sent unmodified, and the content of
    ''' the returned string is defined by the service.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/PinPhraseAddQuestion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function PinPhraseAddQuestion(ByVal question As String) As String
        Dim results() As Object = Me.Invoke("PinPhraseAddQuestion", New Object() {question})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub PinPhraseAddQuestionAsync(ByVal question As String)
        Me.PinPhraseAddQuestionAsync(question, Nothing)
    End Sub

    ''' <summary>
    ''' Calls for different questions may overlap, as long as each call that passes a non-Nothing
    ''' userState uses a distinct one.
    ''' </summary>
    Public Overloads Sub PinPhraseAddQuestionAsync(ByVal question As String, ByVal userState As Object)
        If (Me.PinPhraseAddQuestionOperationCompleted Is Nothing) Then
            Me.PinPhraseAddQuestionOperationCompleted = AddressOf Me.OnPinPhraseAddQuestionOperationCompleted
        End If
        Me.InvokeAsync("PinPhraseAddQuestion", New Object() {question}, Me.PinPhraseAddQuestionOperationCompleted, userState)
    End Sub

    Private Sub OnPinPhraseAddQuestionOperationCompleted(ByVal arg As Object)
        If (Not (Me.PinPhraseAddQuestionCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent PinPhraseAddQuestionCompleted(Me, New PinPhraseAddQuestionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' oldQuestion is sent first and newQuestion second, under elements named after those
    ''' parameters. Swapped values at a call site are not detected here.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/PinPhraseEditQuestion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function PinPhraseEditQuestion(ByVal oldQuestion As String, ByVal newQuestion As String) As String
        ' Two-element array in signature order, old question first.
        Dim results() As Object = Me.Invoke("PinPhraseEditQuestion", New Object() {oldQuestion, newQuestion})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub PinPhraseEditQuestionAsync(ByVal oldQuestion As String, ByVal newQuestion As String)
        Me.PinPhraseEditQuestionAsync(oldQuestion, newQuestion, Nothing)
    End Sub

    Public Overloads Sub PinPhraseEditQuestionAsync(ByVal oldQuestion As String, ByVal newQuestion As String, ByVal userState As Object)
        If (Me.PinPhraseEditQuestionOperationCompleted Is Nothing) Then
            Me.PinPhraseEditQuestionOperationCompleted = AddressOf Me.OnPinPhraseEditQuestionOperationCompleted
        End If
        Me.InvokeAsync("PinPhraseEditQuestion", New Object() {oldQuestion, newQuestion}, Me.PinPhraseEditQuestionOperationCompleted, userState)
    End Sub

    Private Sub OnPinPhraseEditQuestionOperationCompleted(ByVal arg As Object)
        If (Not (Me.PinPhraseEditQuestionCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent PinPhraseEditQuestionCompleted(Me, New PinPhraseEditQuestionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Single-string operation. Its argument array has the same layout as PinPhraseAddQuestion but
    ''' it targets its own SOAPAction.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/PinPhraseRemoveQuestion", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function PinPhraseRemoveQuestion(ByVal question As String) As String
        Dim results() As Object = Me.Invoke("PinPhraseRemoveQuestion", New Object() {question})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub PinPhraseRemoveQuestionAsync(ByVal question As String)
        Me.PinPhraseRemoveQuestionAsync(question, Nothing)
    End Sub

    ''' <summary>
    ''' Starts the removal request; the outcome string arrives only through
    ''' PinPhraseRemoveQuestionCompleted.
    ''' </summary>
    Public Overloads Sub PinPhraseRemoveQuestionAsync(ByVal question As String, ByVal userState As Object)
        If (Me.PinPhraseRemoveQuestionOperationCompleted Is Nothing) Then
            Me.PinPhraseRemoveQuestionOperationCompleted = AddressOf Me.OnPinPhraseRemoveQuestionOperationCompleted
        End If
        Me.InvokeAsync("PinPhraseRemoveQuestion", New Object() {question}, Me.PinPhraseRemoveQuestionOperationCompleted, userState)
    End Sub

    Private Sub OnPinPhraseRemoveQuestionOperationCompleted(ByVal arg As Object)
        If (Not (Me.PinPhraseRemoveQuestionCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent PinPhraseRemoveQuestionCompleted(Me, New PinPhraseRemoveQuestionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Combines a Boolean, a TokenTypes enum value and two strings. The Boolean is written as xsd
    ''' boolean text and the enum by member name, so tokenType must hold a defined member or
    ''' serialization fails.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/TokenHardwareAdd", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function TokenHardwareAdd(ByVal accountName As String, ByVal enabled As Boolean, ByVal tokenType As TokenTypes, ByVal tokenId As String) As String
        ' Four arguments, with enabled at index 1 and tokenType at index 2.
        Dim results() As Object = Me.Invoke("TokenHardwareAdd", New Object() {accountName, enabled, tokenType, tokenId})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub TokenHardwareAddAsync(ByVal accountName As String, ByVal enabled As Boolean, ByVal tokenType As TokenTypes, ByVal tokenId As String)
        Me.TokenHardwareAddAsync(accountName, enabled, tokenType, tokenId, Nothing)
    End Sub

    ''' <summary>
    ''' Boolean and enum arguments are boxed into the array; serialization happens later on the base
    ''' class's worker path.
    ''' </summary>
    Public Overloads Sub TokenHardwareAddAsync(ByVal accountName As String, ByVal enabled As Boolean, ByVal tokenType As TokenTypes, ByVal tokenId As String, ByVal userState As Object)
        If (Me.TokenHardwareAddOperationCompleted Is Nothing) Then
            Me.TokenHardwareAddOperationCompleted = AddressOf Me.OnTokenHardwareAddOperationCompleted
        End If
        Me.InvokeAsync("TokenHardwareAdd", New Object() {accountName, enabled, tokenType, tokenId}, Me.TokenHardwareAddOperationCompleted, userState)
    End Sub

    Private Sub OnTokenHardwareAddOperationCompleted(ByVal arg As Object)
        If (Not (Me.TokenHardwareAddCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent TokenHardwareAddCompleted(Me, New TokenHardwareAddCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' The second parameter is spelled tokenID, and in wrapped style that spelling becomes the XML
    ''' element name. It therefore differs from the tokenId element of TokenHardwareAdd, and since
    ''' XML names are case-sensitive, the capitalisation has to stay as it is.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/TokenHardwareRemove", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function TokenHardwareRemove(ByVal accountName As String, ByVal tokenID As String) As String
        ' Two-element array: account name, then token identifier.
        Dim results() As Object = Me.Invoke("TokenHardwareRemove", New Object() {accountName, tokenID})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub TokenHardwareRemoveAsync(ByVal accountName As String, ByVal tokenID As String)
        Me.TokenHardwareRemoveAsync(accountName, tokenID, Nothing)
    End Sub

    Public Overloads Sub TokenHardwareRemoveAsync(ByVal accountName As String, ByVal tokenID As String, ByVal userState As Object)
        If (Me.TokenHardwareRemoveOperationCompleted Is Nothing) Then
            Me.TokenHardwareRemoveOperationCompleted = AddressOf Me.OnTokenHardwareRemoveOperationCompleted
        End If
        Me.InvokeAsync("TokenHardwareRemove", New Object() {accountName, tokenID}, Me.TokenHardwareRemoveOperationCompleted, userState)
    End Sub

    Private Sub OnTokenHardwareRemoveOperationCompleted(ByVal arg As Object)
        If (Not (Me.TokenHardwareRemoveCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent TokenHardwareRemoveCompleted(Me, New TokenHardwareRemoveCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Sends accountName, enabled and tokenID in that order. The parameter is named enabled as in
    ''' TokenHardwareAdd, but here it sits at index 1 and is followed directly by the token
    ''' identifier.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/TokenHardwareEnabled", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function TokenHardwareEnabled(ByVal accountName As String, ByVal enabled As Boolean, ByVal tokenID As String) As String
        Dim results() As Object = Me.Invoke("TokenHardwareEnabled", New Object() {accountName, enabled, tokenID})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub TokenHardwareEnabledAsync(ByVal accountName As String, ByVal enabled As Boolean, ByVal tokenID As String)
        Me.TokenHardwareEnabledAsync(accountName, enabled, tokenID, Nothing)
    End Sub

    ''' <summary>
    ''' Same flow as the other Async overloads; only the operation name string and the argument
    ''' array differ.
    ''' </summary>
    Public Overloads Sub TokenHardwareEnabledAsync(ByVal accountName As String, ByVal enabled As Boolean, ByVal tokenID As String, ByVal userState As Object)
        If (Me.TokenHardwareEnabledOperationCompleted Is Nothing) Then
            Me.TokenHardwareEnabledOperationCompleted = AddressOf Me.OnTokenHardwareEnabledOperationCompleted
        End If
        Me.InvokeAsync("TokenHardwareEnabled", New Object() {accountName, enabled, tokenID}, Me.TokenHardwareEnabledOperationCompleted, userState)
    End Sub

    Private Sub OnTokenHardwareEnabledOperationCompleted(ByVal arg As Object)
        If (Not (Me.TokenHardwareEnabledCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent TokenHardwareEnabledCompleted(Me, New TokenHardwareEnabledCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' gridSize is sent as an xsd int. No bounds are checked on this side, so zero or negative
    ''' sizes reach the service unchanged. The MIP string is passed as given.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/PinGridChangeMIP", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function PinGridChangeMIP(ByVal accountName As String, ByVal gridSize As Integer, ByVal MIP As String) As String
        ' Argument order is accountName, gridSize, MIP. PinGridProvision uses the same first three
        ' positions.
        Dim results() As Object = Me.Invoke("PinGridChangeMIP", New Object() {accountName, gridSize, MIP})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub PinGridChangeMIPAsync(ByVal accountName As String, ByVal gridSize As Integer, ByVal MIP As String)
        Me.PinGridChangeMIPAsync(accountName, gridSize, MIP, Nothing)
    End Sub

    Public Overloads Sub PinGridChangeMIPAsync(ByVal accountName As String, ByVal gridSize As Integer, ByVal MIP As String, ByVal userState As Object)
        If (Me.PinGridChangeMIPOperationCompleted Is Nothing) Then
            Me.PinGridChangeMIPOperationCompleted = AddressOf Me.OnPinGridChangeMIPOperationCompleted
        End If
        Me.InvokeAsync("PinGridChangeMIP", New Object() {accountName, gridSize, MIP}, Me.PinGridChangeMIPOperationCompleted, userState)
    End Sub

    Private Sub OnPinGridChangeMIPOperationCompleted(ByVal arg As Object)
        If (Not (Me.PinGridChangeMIPCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent PinGridChangeMIPCompleted(Me, New PinGridChangeMIPCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' The same first three arguments as PinGridChangeMIP, plus OverrideRestrictions. Its element
    ''' name keeps the leading capital, because it is taken from the parameter name.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/PinGridProvision", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function PinGridProvision(ByVal accountName As String, ByVal gridSize As Integer, ByVal MIP As String, ByVal OverrideRestrictions As Boolean) As String
        ' Four elements; the Boolean flag is last.
        Dim results() As Object = Me.Invoke("PinGridProvision", New Object() {accountName, gridSize, MIP, OverrideRestrictions})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub PinGridProvisionAsync(ByVal accountName As String, ByVal gridSize As Integer, ByVal MIP As String, ByVal OverrideRestrictions As Boolean)
        Me.PinGridProvisionAsync(accountName, gridSize, MIP, OverrideRestrictions, Nothing)
    End Sub

    ''' <summary>
    ''' The Boolean OverrideRestrictions is boxed into the array together with the Integer gridSize.
    ''' </summary>
    Public Overloads Sub PinGridProvisionAsync(ByVal accountName As String, ByVal gridSize As Integer, ByVal MIP As String, ByVal OverrideRestrictions As Boolean, ByVal userState As Object)
        If (Me.PinGridProvisionOperationCompleted Is Nothing) Then
            Me.PinGridProvisionOperationCompleted = AddressOf Me.OnPinGridProvisionOperationCompleted
        End If
        Me.InvokeAsync("PinGridProvision", New Object() {accountName, gridSize, MIP, OverrideRestrictions}, Me.PinGridProvisionOperationCompleted, userState)
    End Sub

    Private Sub OnPinGridProvisionOperationCompleted(ByVal arg As Object)
        If (Not (Me.PinGridProvisionCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent PinGridProvisionCompleted(Me, New PinGridProvisionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' accountName, codeWord and OTPcodeLength are sent in that order. OTPcodeLength is an Integer
    ''' passed as given, with no range check here.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/PinPhraseProvision", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function PinPhraseProvision(ByVal accountName As String, ByVal codeWord As String, ByVal OTPcodeLength As Integer) As String
        ' Three-element argument array matching the signature.
        Dim results() As Object = Me.Invoke("PinPhraseProvision", New Object() {accountName, codeWord, OTPcodeLength})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub PinPhraseProvisionAsync(ByVal accountName As String, ByVal codeWord As String, ByVal OTPcodeLength As Integer)
        Me.PinPhraseProvisionAsync(accountName, codeWord, OTPcodeLength, Nothing)
    End Sub

    Public Overloads Sub PinPhraseProvisionAsync(ByVal accountName As String, ByVal codeWord As String, ByVal OTPcodeLength As Integer, ByVal userState As Object)
        If (Me.PinPhraseProvisionOperationCompleted Is Nothing) Then
            Me.PinPhraseProvisionOperationCompleted = AddressOf Me.OnPinPhraseProvisionOperationCompleted
        End If
        Me.InvokeAsync("PinPhraseProvision", New Object() {accountName, codeWord, OTPcodeLength}, Me.PinPhraseProvisionOperationCompleted, userState)
    End Sub

    Private Sub OnPinPhraseProvisionOperationCompleted(ByVal arg As Object)
        If (Not (Me.PinPhraseProvisionCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent PinPhraseProvisionCompleted(Me, New PinPhraseProvisionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Four arguments: accountName, PIN, PINisADpassword and OTPcodeLength. The two non-string
    ''' values are written as xsd boolean and xsd int.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/PinPassProvision", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function PinPassProvision(ByVal accountName As String, ByVal PIN As String, ByVal PINisADpassword As Boolean, ByVal OTPcodeLength As Integer) As String
        ' The Boolean sits at index 2 and the Integer at index 3. Reordering the signature without
        ' changing this array would mismatch the values.
        Dim results() As Object = Me.Invoke("PinPassProvision", New Object() {accountName, PIN, PINisADpassword, OTPcodeLength})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub PinPassProvisionAsync(ByVal accountName As String, ByVal PIN As String, ByVal PINisADpassword As Boolean, ByVal OTPcodeLength As Integer)
        Me.PinPassProvisionAsync(accountName, PIN, PINisADpassword, OTPcodeLength, Nothing)
    End Sub

    Public Overloads Sub PinPassProvisionAsync(ByVal accountName As String, ByVal PIN As String, ByVal PINisADpassword As Boolean, ByVal OTPcodeLength As Integer, ByVal userState As Object)
        If (Me.PinPassProvisionOperationCompleted Is Nothing) Then
            Me.PinPassProvisionOperationCompleted = AddressOf Me.OnPinPassProvisionOperationCompleted
        End If
        Me.InvokeAsync("PinPassProvision", New Object() {accountName, PIN, PINisADpassword, OTPcodeLength}, Me.PinPassProvisionOperationCompleted, userState)
    End Sub

    Private Sub OnPinPassProvisionOperationCompleted(ByVal arg As Object)
        If (Not (Me.PinPassProvisionCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent PinPassProvisionCompleted(Me, New PinPassProvisionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Sends the account name and the password string exactly as given, as two child elements of
    ''' the operation's wrapper.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SetOnlineVaultAdPassword", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function SetOnlineVaultAdPassword(ByVal accountName As String, ByVal plainTextPassword As String) As String
        ' Two-element array: account name, then password.
        Dim results() As Object = Me.Invoke("SetOnlineVaultAdPassword", New Object() {accountName, plainTextPassword})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub SetOnlineVaultAdPasswordAsync(ByVal accountName As String, ByVal plainTextPassword As String)
        Me.SetOnlineVaultAdPasswordAsync(accountName, plainTextPassword, Nothing)
    End Sub

    Public Overloads Sub SetOnlineVaultAdPasswordAsync(ByVal accountName As String, ByVal plainTextPassword As String, ByVal userState As Object)
        If (Me.SetOnlineVaultAdPasswordOperationCompleted Is Nothing) Then
            Me.SetOnlineVaultAdPasswordOperationCompleted = AddressOf Me.OnSetOnlineVaultAdPasswordOperationCompleted
        End If
        Me.InvokeAsync("SetOnlineVaultAdPassword", New Object() {accountName, plainTextPassword}, Me.SetOnlineVaultAdPasswordOperationCompleted, userState)
    End Sub

    Private Sub OnSetOnlineVaultAdPasswordOperationCompleted(ByVal arg As Object)
        If (Not (Me.SetOnlineVaultAdPasswordCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SetOnlineVaultAdPasswordCompleted(Me, New SetOnlineVaultAdPasswordCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Same two-string shape as SetOnlineVaultAdPassword but a distinct action; the second element
    ''' is named ADpassword.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SetADpassword", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function SetADpassword(ByVal accountName As String, ByVal ADpassword As String) As String
        ' The password is the second element of the argument array, after the account name.
        Dim results() As Object = Me.Invoke("SetADpassword", New Object() {accountName, ADpassword})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub SetADpasswordAsync(ByVal accountName As String, ByVal ADpassword As String)
        Me.SetADpasswordAsync(accountName, ADpassword, Nothing)
    End Sub

    Public Overloads Sub SetADpasswordAsync(ByVal accountName As String, ByVal ADpassword As String, ByVal userState As Object)
        If (Me.SetADpasswordOperationCompleted Is Nothing) Then
            Me.SetADpasswordOperationCompleted = AddressOf Me.OnSetADpasswordOperationCompleted
        End If
        Me.InvokeAsync("SetADpassword", New Object() {accountName, ADpassword}, Me.SetADpasswordOperationCompleted, userState)
    End Sub

    Private Sub OnSetADpasswordOperationCompleted(ByVal arg As Object)
        If (Not (Me.SetADpasswordCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SetADpasswordCompleted(Me, New SetADpasswordCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Single account-name call that returns a String, unlike SendRealTimeToken, which returns an
    ''' Integer. Each method's cast has to match the type the response element was deserialized to.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SendToken", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function SendToken(ByVal accountName As String) As String
        Dim results() As Object = Me.Invoke("SendToken", New Object() {accountName})
        ' The CType to String matches the String the deserializer produced for this response
        ' element.
        Return CType(results(0), String)
    End Function

    Public Overloads Sub SendTokenAsync(ByVal accountName As String)
        Me.SendTokenAsync(accountName, Nothing)
    End Sub

    Public Overloads Sub SendTokenAsync(ByVal accountName As String, ByVal userState As Object)
        If (Me.SendTokenOperationCompleted Is Nothing) Then
            Me.SendTokenOperationCompleted = AddressOf Me.OnSendTokenOperationCompleted
        End If
        Me.InvokeAsync("SendToken", New Object() {accountName}, Me.SendTokenOperationCompleted, userState)
    End Sub

    Private Sub OnSendTokenOperationCompleted(ByVal arg As Object)
        If (Not (Me.SendTokenCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SendTokenCompleted(Me, New SendTokenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' accountName, templateName and MIP are sent in that order. The template is identified only by
    ''' the name string, and nothing here checks that it exists.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SendHTMLPinGridLetter", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function SendHTMLPinGridLetter(ByVal accountName As String, ByVal templateName As String, ByVal MIP As String) As String
        ' Three-element array; MIP is last, matching the signature.
        Dim results() As Object = Me.Invoke("SendHTMLPinGridLetter", New Object() {accountName, templateName, MIP})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub SendHTMLPinGridLetterAsync(ByVal accountName As String, ByVal templateName As String, ByVal MIP As String)
        Me.SendHTMLPinGridLetterAsync(accountName, templateName, MIP, Nothing)
    End Sub

    Public Overloads Sub SendHTMLPinGridLetterAsync(ByVal accountName As String, ByVal templateName As String, ByVal MIP As String, ByVal userState As Object)
        If (Me.SendHTMLPinGridLetterOperationCompleted Is Nothing) Then
            Me.SendHTMLPinGridLetterOperationCompleted = AddressOf Me.OnSendHTMLPinGridLetterOperationCompleted
        End If
        Me.InvokeAsync("SendHTMLPinGridLetter", New Object() {accountName, templateName, MIP}, Me.SendHTMLPinGridLetterOperationCompleted, userState)
    End Sub

    Private Sub OnSendHTMLPinGridLetterOperationCompleted(ByVal arg As Object)
        If (Not (Me.SendHTMLPinGridLetterCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SendHTMLPinGridLetterCompleted(Me, New SendHTMLPinGridLetterCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Like SendHTMLPinGridLetter but without the MIP argument: only the account name and template
    ''' name are sent.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SendHTMLPinPhraseLetter", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function SendHTMLPinPhraseLetter(ByVal accountName As String, ByVal templateName As String) As String
        Dim results() As Object = Me.Invoke("SendHTMLPinPhraseLetter", New Object() {accountName, templateName})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub SendHTMLPinPhraseLetterAsync(ByVal accountName As String, ByVal templateName As String)
        Me.SendHTMLPinPhraseLetterAsync(accountName, templateName, Nothing)
    End Sub

    Public Overloads Sub SendHTMLPinPhraseLetterAsync(ByVal accountName As String, ByVal templateName As String, ByVal userState As Object)
        If (Me.SendHTMLPinPhraseLetterOperationCompleted Is Nothing) Then
            Me.SendHTMLPinPhraseLetterOperationCompleted = AddressOf Me.OnSendHTMLPinPhraseLetterOperationCompleted
        End If
        Me.InvokeAsync("SendHTMLPinPhraseLetter", New Object() {accountName, templateName}, Me.SendHTMLPinPhraseLetterOperationCompleted, userState)
    End Sub

    Private Sub OnSendHTMLPinPhraseLetterOperationCompleted(ByVal arg As Object)
        If (Not (Me.SendHTMLPinPhraseLetterCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SendHTMLPinPhraseLetterCompleted(Me, New SendHTMLPinPhraseLetterCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Same two-argument shape as SendHTMLPinPhraseLetter, under its own SOAPAction.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SendHTMLPinPassLetter", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function SendHTMLPinPassLetter(ByVal accountName As String, ByVal templateName As String) As String
        Dim results() As Object = Me.Invoke("SendHTMLPinPassLetter", New Object() {accountName, templateName})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub SendHTMLPinPassLetterAsync(ByVal accountName As String, ByVal templateName As String)
        Me.SendHTMLPinPassLetterAsync(accountName, templateName, Nothing)
    End Sub

    ''' <summary>
    ''' The template name is captured in the argument array when the call starts.
    ''' </summary>
    Public Overloads Sub SendHTMLPinPassLetterAsync(ByVal accountName As String, ByVal templateName As String, ByVal userState As Object)
        If (Me.SendHTMLPinPassLetterOperationCompleted Is Nothing) Then
            Me.SendHTMLPinPassLetterOperationCompleted = AddressOf Me.OnSendHTMLPinPassLetterOperationCompleted
        End If
        Me.InvokeAsync("SendHTMLPinPassLetter", New Object() {accountName, templateName}, Me.SendHTMLPinPassLetterOperationCompleted, userState)
    End Sub

    Private Sub OnSendHTMLPinPassLetterOperationCompleted(ByVal arg As Object)
        If (Not (Me.SendHTMLPinPassLetterCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SendHTMLPinPassLetterCompleted(Me, New SendHTMLPinPassLetterCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Takes no account name; only gridSize and complexPattern are sent, as an xsd int and an xsd
    ''' boolean.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/PinGridGenerateMIP", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function PinGridGenerateMIP(ByVal gridSize As Integer, ByVal complexPattern As Boolean) As String
        ' gridSize is at index 0 and complexPattern at index 1.
        Dim results() As Object = Me.Invoke("PinGridGenerateMIP", New Object() {gridSize, complexPattern})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub PinGridGenerateMIPAsync(ByVal gridSize As Integer, ByVal complexPattern As Boolean)
        Me.PinGridGenerateMIPAsync(gridSize, complexPattern, Nothing)
    End Sub

    Public Overloads Sub PinGridGenerateMIPAsync(ByVal gridSize As Integer, ByVal complexPattern As Boolean, ByVal userState As Object)
        If (Me.PinGridGenerateMIPOperationCompleted Is Nothing) Then
            Me.PinGridGenerateMIPOperationCompleted = AddressOf Me.OnPinGridGenerateMIPOperationCompleted
        End If
        Me.InvokeAsync("PinGridGenerateMIP", New Object() {gridSize, complexPattern}, Me.PinGridGenerateMIPOperationCompleted, userState)
    End Sub

    Private Sub OnPinGridGenerateMIPOperationCompleted(ByVal arg As Object)
        If (Not (Me.PinGridGenerateMIPCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent PinGridGenerateMIPCompleted(Me, New PinGridGenerateMIPCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Operation without arguments that returns a String. It sends the same empty wrapper body as
    ''' GetServerVersion.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/PinPhraseGenerateCodeword", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function PinPhraseGenerateCodeword() As String
        ' Zero-length argument array for a parameterless operation.
        Dim results() As Object = Me.Invoke("PinPhraseGenerateCodeword", New Object(-1) {})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub PinPhraseGenerateCodewordAsync()
        Me.PinPhraseGenerateCodewordAsync(Nothing)
    End Sub

    Public Overloads Sub PinPhraseGenerateCodewordAsync(ByVal userState As Object)
        If (Me.PinPhraseGenerateCodewordOperationCompleted Is Nothing) Then
            Me.PinPhraseGenerateCodewordOperationCompleted = AddressOf Me.OnPinPhraseGenerateCodewordOperationCompleted
        End If
        Me.InvokeAsync("PinPhraseGenerateCodeword", New Object(-1) {}, Me.PinPhraseGenerateCodewordOperationCompleted, userState)
    End Sub

    Private Sub OnPinPhraseGenerateCodewordOperationCompleted(ByVal arg As Object)
        If (Not (Me.PinPhraseGenerateCodewordCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent PinPhraseGenerateCodewordCompleted(Me, New PinPhraseGenerateCodewordCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Operation without arguments, like PinPhraseGenerateCodeword, under its own SOAPAction.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/PinPassGeneratePIN", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function PinPassGeneratePIN() As String
        Dim results() As Object = Me.Invoke("PinPassGeneratePIN", New Object(-1) {})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub PinPassGeneratePINAsync()
        Me.PinPassGeneratePINAsync(Nothing)
    End Sub

    ''' <summary>
    ''' Repeated calls without a userState may overlap. They share the same cached callback, and
    ''' each one raises PinPassGeneratePINCompleted once it finishes.
    ''' </summary>
    Public Overloads Sub PinPassGeneratePINAsync(ByVal userState As Object)
        If (Me.PinPassGeneratePINOperationCompleted Is Nothing) Then
            Me.PinPassGeneratePINOperationCompleted = AddressOf Me.OnPinPassGeneratePINOperationCompleted
        End If
        Me.InvokeAsync("PinPassGeneratePIN", New Object(-1) {}, Me.PinPassGeneratePINOperationCompleted, userState)
    End Sub

    Private Sub OnPinPassGeneratePINOperationCompleted(ByVal arg As Object)
        If (Not (Me.PinPassGeneratePINCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent PinPassGeneratePINCompleted(Me, New PinPassGeneratePINCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Single-argument operation that sends only the account name and returns the service's String.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/EnablePinGrid", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function EnablePinGrid(ByVal accountName As String) As String
        Dim results() As Object = Me.Invoke("EnablePinGrid", New Object() {accountName})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub EnablePinGridAsync(ByVal accountName As String)
        Me.EnablePinGridAsync(accountName, Nothing)
    End Sub

    ''' <summary>
    ''' Same lazy-callback pattern; the cached delegate points to OnEnablePinGridOperationCompleted.
    ''' </summary>
    Public Overloads Sub EnablePinGridAsync(ByVal accountName As String, ByVal userState As Object)
        If (Me.EnablePinGridOperationCompleted Is Nothing) Then
            Me.EnablePinGridOperationCompleted = AddressOf Me.OnEnablePinGridOperationCompleted
        End If
        Me.InvokeAsync("EnablePinGrid", New Object() {accountName}, Me.EnablePinGridOperationCompleted, userState)
    End Sub

    Private Sub OnEnablePinGridOperationCompleted(ByVal arg As Object)
        If (Not (Me.EnablePinGridCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent EnablePinGridCompleted(Me, New EnablePinGridCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Same one-string shape as EnablePinGrid but a separate action and wrapper element.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/EnablePinPhrase", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function EnablePinPhrase(ByVal accountName As String) As String
        Dim results() As Object = Me.Invoke("EnablePinPhrase", New Object() {accountName})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub EnablePinPhraseAsync(ByVal accountName As String)
        Me.EnablePinPhraseAsync(accountName, Nothing)
    End Sub

    Public Overloads Sub EnablePinPhraseAsync(ByVal accountName As String, ByVal userState As Object)
        If (Me.EnablePinPhraseOperationCompleted Is Nothing) Then
            Me.EnablePinPhraseOperationCompleted = AddressOf Me.OnEnablePinPhraseOperationCompleted
        End If
        Me.InvokeAsync("EnablePinPhrase", New Object() {accountName}, Me.EnablePinPhraseOperationCompleted, userState)
    End Sub

    Private Sub OnEnablePinPhraseOperationCompleted(ByVal arg As Object)
        If (Not (Me.EnablePinPhraseCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent EnablePinPhraseCompleted(Me, New EnablePinPhraseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Another single-account-name operation; the returned String is passed back uncast apart from
    ''' the CType.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/EnablePinPass", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function EnablePinPass(ByVal accountName As String) As String
        Dim results() As Object = Me.Invoke("EnablePinPass", New Object() {accountName})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub EnablePinPassAsync(ByVal accountName As String)
        Me.EnablePinPassAsync(accountName, Nothing)
    End Sub

    Public Overloads Sub EnablePinPassAsync(ByVal accountName As String, ByVal userState As Object)
        If (Me.EnablePinPassOperationCompleted Is Nothing) Then
            Me.EnablePinPassOperationCompleted = AddressOf Me.OnEnablePinPassOperationCompleted
        End If
        Me.InvokeAsync("EnablePinPass", New Object() {accountName}, Me.EnablePinPassOperationCompleted, userState)
    End Sub

    Private Sub OnEnablePinPassOperationCompleted(ByVal arg As Object)
        If (Not (Me.EnablePinPassCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent EnablePinPassCompleted(Me, New EnablePinPassCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Mirrors EnablePinGrid with a different action; the request has the same single element.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/DisablePinGrid", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function DisablePinGrid(ByVal accountName As String) As String
        Dim results() As Object = Me.Invoke("DisablePinGrid", New Object() {accountName})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub DisablePinGridAsync(ByVal accountName As String)
        Me.DisablePinGridAsync(accountName, Nothing)
    End Sub

    Public Overloads Sub DisablePinGridAsync(ByVal accountName As String, ByVal userState As Object)
        If (Me.DisablePinGridOperationCompleted Is Nothing) Then
            Me.DisablePinGridOperationCompleted = AddressOf Me.OnDisablePinGridOperationCompleted
        End If
        Me.InvokeAsync("DisablePinGrid", New Object() {accountName}, Me.DisablePinGridOperationCompleted, userState)
    End Sub

    Private Sub OnDisablePinGridOperationCompleted(ByVal arg As Object)
        If (Not (Me.DisablePinGridCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent DisablePinGridCompleted(Me, New DisablePinGridCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Mirrors EnablePinPhrase with a different action; only the account name is sent.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/DisablePinPhrase", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function DisablePinPhrase(ByVal accountName As String) As String
        Dim results() As Object = Me.Invoke("DisablePinPhrase", New Object() {accountName})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub DisablePinPhraseAsync(ByVal accountName As String)
        Me.DisablePinPhraseAsync(accountName, Nothing)
    End Sub

    Public Overloads Sub DisablePinPhraseAsync(ByVal accountName As String, ByVal userState As Object)
        If (Me.DisablePinPhraseOperationCompleted Is Nothing) Then
            Me.DisablePinPhraseOperationCompleted = AddressOf Me.OnDisablePinPhraseOperationCompleted
        End If
        Me.InvokeAsync("DisablePinPhrase", New Object() {accountName}, Me.DisablePinPhraseOperationCompleted, userState)
    End Sub

    Private Sub OnDisablePinPhraseOperationCompleted(ByVal arg As Object)
        If (Not (Me.DisablePinPhraseCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent DisablePinPhraseCompleted(Me, New DisablePinPhraseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Mirrors EnablePinPass with a different action; the String result is returned as received.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/DisablePinPass", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function DisablePinPass(ByVal accountName As String) As String
        Dim results() As Object = Me.Invoke("DisablePinPass", New Object() {accountName})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub DisablePinPassAsync(ByVal accountName As String)
        Me.DisablePinPassAsync(accountName, Nothing)
    End Sub

    ''' <summary>
    ''' Like every Async overload, this returns before the request completes, so the disable outcome
    ''' is only known once DisablePinPassCompleted fires.
    ''' </summary>
    Public Overloads Sub DisablePinPassAsync(ByVal accountName As String, ByVal userState As Object)
        If (Me.DisablePinPassOperationCompleted Is Nothing) Then
            Me.DisablePinPassOperationCompleted = AddressOf Me.OnDisablePinPassOperationCompleted
        End If
        Me.InvokeAsync("DisablePinPass", New Object() {accountName}, Me.DisablePinPassOperationCompleted, userState)
    End Sub

    Private Sub OnDisablePinPassOperationCompleted(ByVal arg As Object)
        If (Not (Me.DisablePinPassCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent DisablePinPassCompleted(Me, New DisablePinPassCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Sends only the account name and returns a String.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GenerateNewUserSeed", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GenerateNewUserSeed(ByVal accountName As String) As String
        Dim results() As Object = Me.Invoke("GenerateNewUserSeed", New Object() {accountName})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub GenerateNewUserSeedAsync(ByVal accountName As String)
        Me.GenerateNewUserSeedAsync(accountName, Nothing)
    End Sub

    ''' <summary>
    ''' The account name is the single element of the argument array for the asynchronous request.
    ''' </summary>
    Public Overloads Sub GenerateNewUserSeedAsync(ByVal accountName As String, ByVal userState As Object)
        If (Me.GenerateNewUserSeedOperationCompleted Is Nothing) Then
            Me.GenerateNewUserSeedOperationCompleted = AddressOf Me.OnGenerateNewUserSeedOperationCompleted
        End If
        Me.InvokeAsync("GenerateNewUserSeed", New Object() {accountName}, Me.GenerateNewUserSeedOperationCompleted, userState)
    End Sub

    Private Sub OnGenerateNewUserSeedOperationCompleted(ByVal arg As Object)
        If (Not (Me.GenerateNewUserSeedCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GenerateNewUserSeedCompleted(Me, New GenerateNewUserSeedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Sends accountName, an EmergencyOverrideExpiryMethods enum value, a Boolean and a code
    ''' string. The enum is serialized by member name, so an undefined numeric value fails
    ''' serialization. The code string is sent as given.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/EnableEmergencyOverride", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function EnableEmergencyOverride(ByVal accountName As String, ByVal emergencyOverrideExpiryMethod As EmergencyOverrideExpiryMethods, ByVal useADpassword As Boolean, ByVal emergencyOverrideCode As String) As String
        ' Four elements in signature order: the enum at index 1, the Boolean at index 2 and the
        ' code at index 3.
        Dim results() As Object = Me.Invoke("EnableEmergencyOverride", New Object() {accountName, emergencyOverrideExpiryMethod, useADpassword, emergencyOverrideCode})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub EnableEmergencyOverrideAsync(ByVal accountName As String, ByVal emergencyOverrideExpiryMethod As EmergencyOverrideExpiryMethods, ByVal useADpassword As Boolean, ByVal emergencyOverrideCode As String)
        Me.EnableEmergencyOverrideAsync(accountName, emergencyOverrideExpiryMethod, useADpassword, emergencyOverrideCode, Nothing)
    End Sub

    ''' <summary>
    ''' The enum and Boolean are boxed when the array is built, so the values in effect at the
    ''' moment of the call are the ones sent.
    ''' </summary>
    Public Overloads Sub EnableEmergencyOverrideAsync(ByVal accountName As String, ByVal emergencyOverrideExpiryMethod As EmergencyOverrideExpiryMethods, ByVal useADpassword As Boolean, ByVal emergencyOverrideCode As String, ByVal userState As Object)
        If (Me.EnableEmergencyOverrideOperationCompleted Is Nothing) Then
            Me.EnableEmergencyOverrideOperationCompleted = AddressOf Me.OnEnableEmergencyOverrideOperationCompleted
        End If
        Me.InvokeAsync("EnableEmergencyOverride", New Object() {accountName, emergencyOverrideExpiryMethod, useADpassword, emergencyOverrideCode}, Me.EnableEmergencyOverrideOperationCompleted, userState)
    End Sub

    Private Sub OnEnableEmergencyOverrideOperationCompleted(ByVal arg As Object)
        If (Not (Me.EnableEmergencyOverrideCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent EnableEmergencyOverrideCompleted(Me, New EnableEmergencyOverrideCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Single-argument counterpart to EnableEmergencyOverride; only the account name is sent.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/DisableEmergencyOverride", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function DisableEmergencyOverride(ByVal accountName As String) As String
        Dim results() As Object = Me.Invoke("DisableEmergencyOverride", New Object() {accountName})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub DisableEmergencyOverrideAsync(ByVal accountName As String)
        Me.DisableEmergencyOverrideAsync(accountName, Nothing)
    End Sub

    Public Overloads Sub DisableEmergencyOverrideAsync(ByVal accountName As String, ByVal userState As Object)
        If (Me.DisableEmergencyOverrideOperationCompleted Is Nothing) Then
            Me.DisableEmergencyOverrideOperationCompleted = AddressOf Me.OnDisableEmergencyOverrideOperationCompleted
        End If
        Me.InvokeAsync("DisableEmergencyOverride", New Object() {accountName}, Me.DisableEmergencyOverrideOperationCompleted, userState)
    End Sub

    Private Sub OnDisableEmergencyOverrideOperationCompleted(ByVal arg As Object)
        If (Not (Me.DisableEmergencyOverrideCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent DisableEmergencyOverrideCompleted(Me, New DisableEmergencyOverrideCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Single account-name operation returning the service's String.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/DeleteUser", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function DeleteUser(ByVal accountName As String) As String
        Dim results() As Object = Me.Invoke("DeleteUser", New Object() {accountName})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub DeleteUserAsync(ByVal accountName As String)
        Me.DeleteUserAsync(accountName, Nothing)
    End Sub

    ''' <summary>
    ''' The account name is copied into the argument array; the outcome arrives later through
    ''' DeleteUserCompleted.
    ''' </summary>
    Public Overloads Sub DeleteUserAsync(ByVal accountName As String, ByVal userState As Object)
        If (Me.DeleteUserOperationCompleted Is Nothing) Then
            Me.DeleteUserOperationCompleted = AddressOf Me.OnDeleteUserOperationCompleted
        End If
        Me.InvokeAsync("DeleteUser", New Object() {accountName}, Me.DeleteUserOperationCompleted, userState)
    End Sub

    Private Sub OnDeleteUserOperationCompleted(ByVal arg As Object)
        If (Not (Me.DeleteUserCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent DeleteUserCompleted(Me, New DeleteUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Operation without parameters whose response element is deserialized as an array, which is
    ''' why the cast targets String() rather than String.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetRealms", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetRealms() As String()
        Dim results() As Object = Me.Invoke("GetRealms", New Object(-1) {})
        ' Only the reference is cast; the array itself is the one the deserializer created for
        ' this response.
        Return CType(results(0), String())
    End Function

    Public Overloads Sub GetRealmsAsync()
        Me.GetRealmsAsync(Nothing)
    End Sub

    Public Overloads Sub GetRealmsAsync(ByVal userState As Object)
        If (Me.GetRealmsOperationCompleted Is Nothing) Then
            Me.GetRealmsOperationCompleted = AddressOf Me.OnGetRealmsOperationCompleted
        End If
        Me.InvokeAsync("GetRealms", New Object(-1) {}, Me.GetRealmsOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' A handler reads the String array from index 0 of Results, in the same layout as the
    ''' synchronous call.
    ''' </summary>
    Private Sub OnGetRealmsOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetRealmsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetRealmsCompleted(Me, New GetRealmsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Sends a realm name and returns the Boolean the service reports.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RealmExists", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function RealmExists(ByVal realm As String) As Boolean
        Dim results() As Object = Me.Invoke("RealmExists", New Object() {realm})
        ' Unboxes the Boolean in the same way as PasswordHashExists.
        Return CType(results(0), Boolean)
    End Function

    Public Overloads Sub RealmExistsAsync(ByVal realm As String)
        Me.RealmExistsAsync(realm, Nothing)
    End Sub

    Public Overloads Sub RealmExistsAsync(ByVal realm As String, ByVal userState As Object)
        If (Me.RealmExistsOperationCompleted Is Nothing) Then
            Me.RealmExistsOperationCompleted = AddressOf Me.OnRealmExistsOperationCompleted
        End If
        Me.InvokeAsync("RealmExists", New Object() {realm}, Me.RealmExistsOperationCompleted, userState)
    End Sub

    Private Sub OnRealmExistsOperationCompleted(ByVal arg As Object)
        If (Not (Me.RealmExistsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent RealmExistsCompleted(Me, New RealmExistsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Sends only the account name. CreateUserEx adds name and mail fields to the same kind of
    ''' call.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CreateUser", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function CreateUser(ByVal accountName As String) As String
        Dim results() As Object = Me.Invoke("CreateUser", New Object() {accountName})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub CreateUserAsync(ByVal accountName As String)
        Me.CreateUserAsync(accountName, Nothing)
    End Sub

    Public Overloads Sub CreateUserAsync(ByVal accountName As String, ByVal userState As Object)
        If (Me.CreateUserOperationCompleted Is Nothing) Then
            Me.CreateUserOperationCompleted = AddressOf Me.OnCreateUserOperationCompleted
        End If
        Me.InvokeAsync("CreateUser", New Object() {accountName}, Me.CreateUserOperationCompleted, userState)
    End Sub

    Private Sub OnCreateUserOperationCompleted(ByVal arg As Object)
        If (Not (Me.CreateUserCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent CreateUserCompleted(Me, New CreateUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Sends accountName, firstName, lastName and mailAddress in that order. The mail address is a
    ''' plain string and is not validated here.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CreateUserEx", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function CreateUserEx(ByVal accountName As String, ByVal firstName As String, ByVal lastName As String, ByVal mailAddress As String) As String
        ' Four strings in signature order. The element names come from the parameter names,
        ' including the camel-case mailAddress.
        Dim results() As Object = Me.Invoke("CreateUserEx", New Object() {accountName, firstName, lastName, mailAddress})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub CreateUserExAsync(ByVal accountName As String, ByVal firstName As String, ByVal lastName As String, ByVal mailAddress As String)
        Me.CreateUserExAsync(accountName, firstName, lastName, mailAddress, Nothing)
    End Sub

    Public Overloads Sub CreateUserExAsync(ByVal accountName As String, ByVal firstName As String, ByVal lastName As String, ByVal mailAddress As String, ByVal userState As Object)
        If (Me.CreateUserExOperationCompleted Is Nothing) Then
            Me.CreateUserExOperationCompleted = AddressOf Me.OnCreateUserExOperationCompleted
        End If
        Me.InvokeAsync("CreateUserEx", New Object() {accountName, firstName, lastName, mailAddress}, Me.CreateUserExOperationCompleted, userState)
    End Sub

    Private Sub OnCreateUserExOperationCompleted(ByVal arg As Object)
        If (Not (Me.CreateUserExCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent CreateUserExCompleted(Me, New CreateUserExCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' names is a single String, not an array, so it reaches the service as one element holding
    ''' exactly the text given.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetSettingsProperty", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetSettingsProperty(ByVal names As String) As String
        Dim results() As Object = Me.Invoke("GetSettingsProperty", New Object() {names})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub GetSettingsPropertyAsync(ByVal names As String)
        Me.GetSettingsPropertyAsync(names, Nothing)
    End Sub

    ''' <summary>
    ''' The names string is captured into the argument array when the request starts.
    ''' </summary>
    Public Overloads Sub GetSettingsPropertyAsync(ByVal names As String, ByVal userState As Object)
        If (Me.GetSettingsPropertyOperationCompleted Is Nothing) Then
            Me.GetSettingsPropertyOperationCompleted = AddressOf Me.OnGetSettingsPropertyOperationCompleted
        End If
        Me.InvokeAsync("GetSettingsProperty", New Object() {names}, Me.GetSettingsPropertyOperationCompleted, userState)
    End Sub

    Private Sub OnGetSettingsPropertyOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetSettingsPropertyCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetSettingsPropertyCompleted(Me, New GetSettingsPropertyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Operation without parameters returning a String; no arguments are serialized.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetGlobalSettings", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetGlobalSettings() As String
        Dim results() As Object = Me.Invoke("GetGlobalSettings", New Object(-1) {})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub GetGlobalSettingsAsync()
        Me.GetGlobalSettingsAsync(Nothing)
    End Sub

    Public Overloads Sub GetGlobalSettingsAsync(ByVal userState As Object)
        If (Me.GetGlobalSettingsOperationCompleted Is Nothing) Then
            Me.GetGlobalSettingsOperationCompleted = AddressOf Me.OnGetGlobalSettingsOperationCompleted
        End If
        Me.InvokeAsync("GetGlobalSettings", New Object(-1) {}, Me.GetGlobalSettingsOperationCompleted, userState)
    End Sub

    Private Sub OnGetGlobalSettingsOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetGlobalSettingsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetGlobalSettingsCompleted(Me, New GetGlobalSettingsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Sends the account name and a base64 certificate string. As with
    ''' AuthenticateUserAdPasswordless, encoding the certificate is left to the caller.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetUser", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetUser(ByVal accountName As String, ByVal base64Cert As String) As String
        Dim results() As Object = Me.Invoke("GetUser", New Object() {accountName, base64Cert})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub GetUserAsync(ByVal accountName As String, ByVal base64Cert As String)
        Me.GetUserAsync(accountName, base64Cert, Nothing)
    End Sub

    ''' <summary>
    ''' Two-element argument array: account name at index 0, certificate text at index 1.
    ''' </summary>
    Public Overloads Sub GetUserAsync(ByVal accountName As String, ByVal base64Cert As String, ByVal userState As Object)
        If (Me.GetUserOperationCompleted Is Nothing) Then
            Me.GetUserOperationCompleted = AddressOf Me.OnGetUserOperationCompleted
        End If
        Me.InvokeAsync("GetUser", New Object() {accountName, base64Cert}, Me.GetUserOperationCompleted, userState)
    End Sub

    Private Sub OnGetUserOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetUserCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetUserCompleted(Me, New GetUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Sends the account name and a names string, returning the service's String.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetUserProperty", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetUserProperty(ByVal accountName As String, ByVal names As String) As String
        Dim results() As Object = Me.Invoke("GetUserProperty", New Object() {accountName, names})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub GetUserPropertyAsync(ByVal accountName As String, ByVal names As String)
        Me.GetUserPropertyAsync(accountName, names, Nothing)
    End Sub

    Public Overloads Sub GetUserPropertyAsync(ByVal accountName As String, ByVal names As String, ByVal userState As Object)
        If (Me.GetUserPropertyOperationCompleted Is Nothing) Then
            Me.GetUserPropertyOperationCompleted = AddressOf Me.OnGetUserPropertyOperationCompleted
        End If
        Me.InvokeAsync("GetUserProperty", New Object() {accountName, names}, Me.GetUserPropertyOperationCompleted, userState)
    End Sub

    Private Sub OnGetUserPropertyOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetUserPropertyCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetUserPropertyCompleted(Me, New GetUserPropertyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' names and values are two separate strings. Whether they correspond to each other is not
    ''' checked on this side.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SetSettingsProperty", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function SetSettingsProperty(ByVal names As String, ByVal values As String) As String
        ' names at index 0 and values at index 1, matching the signature.
        Dim results() As Object = Me.Invoke("SetSettingsProperty", New Object() {names, values})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub SetSettingsPropertyAsync(ByVal names As String, ByVal values As String)
        Me.SetSettingsPropertyAsync(names, values, Nothing)
    End Sub

    Public Overloads Sub SetSettingsPropertyAsync(ByVal names As String, ByVal values As String, ByVal userState As Object)
        If (Me.SetSettingsPropertyOperationCompleted Is Nothing) Then
            Me.SetSettingsPropertyOperationCompleted = AddressOf Me.OnSetSettingsPropertyOperationCompleted
        End If
        Me.InvokeAsync("SetSettingsProperty", New Object() {names, values}, Me.SetSettingsPropertyOperationCompleted, userState)
    End Sub

    Private Sub OnSetSettingsPropertyOperationCompleted(ByVal arg As Object)
        If (Not (Me.SetSettingsPropertyCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SetSettingsPropertyCompleted(Me, New SetSettingsPropertyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Like SetSettingsProperty but with the account name in front. The three strings are sent in
    ''' signature order.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/SetUserProperty", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function SetUserProperty(ByVal accountName As String, ByVal names As String, ByVal values As String) As String
        Dim results() As Object = Me.Invoke("SetUserProperty", New Object() {accountName, names, values})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub SetUserPropertyAsync(ByVal accountName As String, ByVal names As String, ByVal values As String)
        Me.SetUserPropertyAsync(accountName, names, values, Nothing)
    End Sub

    ''' <summary>
    ''' Three service arguments are packed in the same order as the synchronous call; userState is
    ''' not part of the request.
    ''' </summary>
    Public Overloads Sub SetUserPropertyAsync(ByVal accountName As String, ByVal names As String, ByVal values As String, ByVal userState As Object)
        If (Me.SetUserPropertyOperationCompleted Is Nothing) Then
            Me.SetUserPropertyOperationCompleted = AddressOf Me.OnSetUserPropertyOperationCompleted
        End If
        Me.InvokeAsync("SetUserProperty", New Object() {accountName, names, values}, Me.SetUserPropertyOperationCompleted, userState)
    End Sub

    Private Sub OnSetUserPropertyOperationCompleted(ByVal arg As Object)
        If (Not (Me.SetUserPropertyCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SetUserPropertyCompleted(Me, New SetUserPropertyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Operation without parameters returning a String, sent as an empty wrapper element.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetPasswordPolicySettings", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function GetPasswordPolicySettings() As String
        Dim results() As Object = Me.Invoke("GetPasswordPolicySettings", New Object(-1) {})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub GetPasswordPolicySettingsAsync()
        Me.GetPasswordPolicySettingsAsync(Nothing)
    End Sub

    Public Overloads Sub GetPasswordPolicySettingsAsync(ByVal userState As Object)
        If (Me.GetPasswordPolicySettingsOperationCompleted Is Nothing) Then
            Me.GetPasswordPolicySettingsOperationCompleted = AddressOf Me.OnGetPasswordPolicySettingsOperationCompleted
        End If
        Me.InvokeAsync("GetPasswordPolicySettings", New Object(-1) {}, Me.GetPasswordPolicySettingsOperationCompleted, userState)
    End Sub

    Private Sub OnGetPasswordPolicySettingsOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetPasswordPolicySettingsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetPasswordPolicySettingsCompleted(Me, New GetPasswordPolicySettingsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Sends accountName, plainTextPassword and a PasswordCheckMode enum value. The enum is written
    ''' by member name, so mode must hold a defined member or serialization fails.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CheckPasswordAgainstPolicy", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
    Public Function CheckPasswordAgainstPolicy(ByVal accountName As String, ByVal plainTextPassword As String, ByVal mode As PasswordCheckMode) As String
        ' The enum is last in the array, matching its position in the signature.
        Dim results() As Object = Me.Invoke("CheckPasswordAgainstPolicy", New Object() {accountName, plainTextPassword, mode})
        Return CType(results(0), String)
    End Function

    Public Overloads Sub CheckPasswordAgainstPolicyAsync(ByVal accountName As String, ByVal plainTextPassword As String, ByVal mode As PasswordCheckMode)
        Me.CheckPasswordAgainstPolicyAsync(accountName, plainTextPassword, mode, Nothing)
    End Sub

    Public Overloads Sub CheckPasswordAgainstPolicyAsync(ByVal accountName As String, ByVal plainTextPassword As String, ByVal mode As PasswordCheckMode, ByVal userState As Object)
        If (Me.CheckPasswordAgainstPolicyOperationCompleted Is Nothing) Then
            Me.CheckPasswordAgainstPolicyOperationCompleted = AddressOf Me.OnCheckPasswordAgainstPolicyOperationCompleted
        End If
        Me.InvokeAsync("CheckPasswordAgainstPolicy", New Object() {accountName, plainTextPassword, mode}, Me.CheckPasswordAgainstPolicyOperationCompleted, userState)
    End Sub

    ''' <summary>
    ''' Raises CheckPasswordAgainstPolicyCompleted with Results whose index 0 holds the returned
    ''' String.
    ''' </summary>
    Private Sub OnCheckPasswordAgainstPolicyOperationCompleted(ByVal arg As Object)
        If (Not (Me.CheckPasswordAgainstPolicyCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent CheckPasswordAgainstPolicyCompleted(Me, New CheckPasswordAgainstPolicyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub

    ''' <summary>
    ''' Shadows the base method but only forwards to it. The outstanding asynchronous call is found
    ''' by its userState, and a cancelled call reports Cancelled in its Completed event args.
    ''' </summary>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub

    ''' <summary>
    ''' Decides whether an endpoint counts as local for the credential logic. It returns True only
    ''' for an absolute URL whose host is localhost, compared without regard to case, and whose port
    ''' is 1024 or higher. Examples: localhost on 8080 gives True, LOCALHOST on 5000 gives True,
    ''' localhost over http with no port gives False, and a remote host on 8080 gives False.
    ''' </summary>
    Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
        ' Nothing or an empty value counts as not local, and this check comes before the value is
        ' handed to System.Uri.
        If ((url Is Nothing)  _
                    OrElse (url Is String.Empty)) Then
            Return false
        End If
        ' The Uri constructor throws UriFormatException for a relative or malformed URL. The
        ' exception propagates to the constructor or the Url setter that asked.
        Dim wsUri As System.Uri = New System.Uri(url)
        ' Port is the explicit port or the scheme's default (80 for http, 443 for https), so a
        ' localhost URL without a port never passes. The host is compared as a literal name, so a
        ' numeric loopback address does not match.
        If ((wsUri.Port >= 1024)  _
                    AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
            Return true
        End If
        ' Any other parsed URL, including localhost on a port below 1024, counts as not local.
        Return false
    End Function
End Class
