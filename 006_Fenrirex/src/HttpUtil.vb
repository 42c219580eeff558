Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Threading

Public Class HttpUtil

    ''' <summary>
    ''' Cache of HttpClient objects for this instance, keyed by "managedThreadId(tag)", so each
    ''' thread and tag pair reuses its own client; every entry shares _httpHandler.
    ''' </summary>
    Private _httpClients As Dictionary(Of String, HttpClient)
    ''' <summary>
    ''' The single handler behind every cached client. Clients are built with disposeHandler False,
    ''' so this instance owns the handler and disposes it only when ConfigureHttpHandler rebuilds
    ''' it.
    ''' </summary>
    Private _httpHandler As HttpClientHandler
    ''' <summary>
    ''' Timeout and access key from the most recent GetHttpClient call on this instance, from any
    ''' thread; a call with different values rebuilds that caller's client.
    ''' </summary>
    Private _httpTimeout As TimeSpan
    Private _httpAccountName As String = String.Empty
    Private _httpDomain As String = String.Empty
    Private _httpPassword As String = String.Empty
    Private _proxyServerHost As String
    Private _proxyServerPort As Integer
    Private _useSystemProxy As Boolean
    Private _useDefaultCredentialsProxy As Boolean
    Private _useDefaultCredentials As Boolean
    Private _useCompression As Boolean
    Private _preAuthenticate As Boolean
    Private _accessKey As String = String.Empty
    ' As we are creating an http object once and reusing for all requests, let's log within the httpUtil
    Private _log As Logfile = New Logfile()

    ''' <summary>
    ''' Process-wide registry of configured instances that the Create overloads search before
    ''' building a new one; entries are added and never removed.
    ''' </summary>
    Private Shared _instances As List(Of HttpUtil) = New List(Of HttpUtil)
    ''' <summary>
    ''' Guards _instances, so two threads asking for the same configuration get one shared instance.
    ''' </summary>
    Private Shared ReadOnly _lock As Object = New Object()

    ''' <summary>
    ''' Host suffixes checked by both certificate callbacks; the list is public and can be changed
    ''' at run time.
    ''' </summary>
    Public Shared ReadOnly SecureDomains As List(Of String) = New List(Of String) From {"partner-vendor.example", "vendor.example", "yubico.com", "vsms.net", "bulksms.co.uk", "bulksms.com", "2way.co.za", "clockworksms.com", "clickatell.com", "infobip.com", "sms-providers.com", "t-mmp.com", "mobilesasa.com", "jawalbsms.ws", "unifonic.com", "yamamah.com"}


    ''' <summary>
    ''' Each construction re-registers the shared callback on ServicePointManager, which is
    ''' process-wide state, so the last assignment wins for every ServicePointManager-based request.
    ''' </summary>
    Public Sub New()
        ConfigureServicePointManager()
        _httpClients = New Dictionary(Of String, HttpClient)()
    End Sub

    ''' <summary>
    ''' The log is swapped in after Me.New, so the handler setup done later by Create writes to the
    ''' caller's log; Nothing keeps the default Logfile.
    ''' </summary>
    Public Sub New(log As Logfile)
        Me.New()
        If log IsNot Nothing Then _log = log
    End Sub

    Public Shared Sub ConfigureServicePointManager()
        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateCertificate
    End Sub


    ''' <summary>
    ''' Returns a cached instance with the same compression and preAuthenticate settings, no proxy
    ''' host, no system proxy and no account; otherwise it builds one. A cached match is returned as
    ''' is, so the log argument only applies to a newly built instance.
    ''' </summary>
    Public Shared Function Create(useCompression As Boolean, preAuthenticate As Boolean, Optional log As Logfile = Nothing) As HttpUtil

        SyncLock _lock
            For Each instance In _instances
                If instance._useCompression = useCompression AndAlso instance._preAuthenticate = preAuthenticate AndAlso
                   String.IsNullOrEmpty(instance._proxyServerHost) AndAlso Not instance._useSystemProxy AndAlso
                   Not instance._useDefaultCredentialsProxy AndAlso String.IsNullOrEmpty(instance._httpAccountName) Then
                    Return instance
                End If
            Next

            Dim util As HttpUtil = New HttpUtil(log)

            ' preAuthenticate is passed twice, so pre-authentication also turns on the handler's
            ' default Windows credentials.
            util.ConfigureHttpHandler(String.Empty, 0, False, False, useCompression, preAuthenticate, preAuthenticate, String.Empty, String.Empty, String.Empty)
            _instances.Add(util)
            Return util
        End SyncLock
    End Function

    ''' <summary>
    ''' Matches on proxy host, port, compression and preAuthenticate only; a new instance uses that
    ''' explicit proxy with no account.
    ''' </summary>
    Public Shared Function Create(proxyServerHost As String, proxyServerPort As Integer, useCompression As Boolean, preAuthenticate As Boolean, Optional log As Logfile = Nothing) As HttpUtil

        SyncLock _lock
            For Each instance In _instances
                If instance._proxyServerHost = proxyServerHost AndAlso instance._proxyServerPort = proxyServerPort AndAlso instance._useCompression = useCompression AndAlso instance._preAuthenticate = preAuthenticate Then
                    Return instance
                End If
            Next

            Dim util As HttpUtil = New HttpUtil(log)

            util.ConfigureHttpHandler(proxyServerHost, proxyServerPort, False, False, useCompression, preAuthenticate, preAuthenticate, String.Empty, String.Empty, String.Empty)
            _instances.Add(util)
            Return util
        End SyncLock
    End Function

    ''' <summary>
    ''' Reuses an instance with the same system-proxy flags, compression and preAuthenticate, no
    ''' explicit proxy host and no account.
    ''' </summary>
    Public Shared Function Create(useSystemProxy As Boolean, useDefaultCredentialsProxy As Boolean, useCompression As Boolean, preAuthenticate As Boolean, Optional log As Logfile = Nothing) As HttpUtil

        SyncLock _lock
            For Each instance In _instances
                If instance._useSystemProxy = useSystemProxy AndAlso
                   instance._useDefaultCredentialsProxy = useDefaultCredentialsProxy AndAlso
                   instance._useCompression = useCompression AndAlso
                   instance._preAuthenticate = preAuthenticate AndAlso
                   String.IsNullOrEmpty(instance._proxyServerHost) AndAlso
                   String.IsNullOrEmpty(instance._httpAccountName) Then
                    Return instance
                End If
            Next

            Dim util As HttpUtil = New HttpUtil(log)

            util.ConfigureHttpHandler(String.Empty, 0, useSystemProxy, useDefaultCredentialsProxy, useCompression, preAuthenticate, preAuthenticate, String.Empty, String.Empty, String.Empty)
            _instances.Add(util)
            Return util
        End SyncLock
    End Function
    ''' <summary>
    ''' A cached instance is reused only when account, domain and password all match exactly, so
    ''' each distinct credential set gets its own handler.
    ''' </summary>
    Public Shared Function Create(useSystemProxy As Boolean, useDefaultCredentialsProxy As Boolean, useCompression As Boolean, preAuthenticate As Boolean, accountName As String, domain As String, password As String, Optional log As Logfile = Nothing) As HttpUtil

        SyncLock _lock
            For Each instance In _instances
                If instance._useSystemProxy = useSystemProxy AndAlso
                   instance._useDefaultCredentialsProxy = useDefaultCredentialsProxy AndAlso
                   instance._useCompression = useCompression AndAlso
                   instance._preAuthenticate = preAuthenticate AndAlso
                   instance._httpAccountName = accountName AndAlso
                   instance._httpDomain = domain AndAlso
                   instance._httpPassword = password Then
                    Return instance
                End If
            Next

            Dim util As HttpUtil = New HttpUtil(log)
            ' Default credentials apply only when pre-authenticating without an account. For
            ' example, preAuthenticate True with accountName "" uses the logged-on identity, while
            ' accountName "svc" gets an explicit NetworkCredential instead.
            Dim DefaultCredentials As Boolean = preAuthenticate AndAlso String.IsNullOrEmpty(accountName)
            util.ConfigureHttpHandler(String.Empty, 0, useSystemProxy, useDefaultCredentialsProxy, useCompression, preAuthenticate, DefaultCredentials, accountName, domain, password)
            _instances.Add(util)
            Return util
        End SyncLock
    End Function

    ''' <summary>
    ''' Fixed profile: compression on and preAuthenticate off, so the match condition tests those
    ''' two flags directly instead of comparing them with arguments.
    ''' </summary>
    Public Shared Function Create(proxyServerHost As String, proxyserverPort As Integer, log As Logfile) As HttpUtil

        SyncLock _lock
            For Each instance In _instances
                If instance._proxyServerHost = proxyServerHost AndAlso instance._proxyServerPort = proxyserverPort AndAlso instance._useCompression AndAlso Not instance._preAuthenticate Then
                    Return instance
                End If
            Next

            Dim util As HttpUtil = New HttpUtil(log)

            util.ConfigureHttpHandler(proxyServerHost, proxyserverPort, False, False, True, False, False, String.Empty, String.Empty, String.Empty)
            _instances.Add(util)
            Return util
        End SyncLock
    End Function

    ''' <summary>
    ''' Fixed profile with compression off and no proxy or account; preAuthenticate also sets
    ''' default credentials.
    ''' </summary>
    Public Shared Function Create(preAuthenticate As Boolean, log As Logfile) As HttpUtil

        SyncLock _lock
            For Each instance In _instances
                If Not instance._useCompression AndAlso instance._preAuthenticate = preAuthenticate AndAlso
                   String.IsNullOrEmpty(instance._proxyServerHost) AndAlso Not instance._useSystemProxy AndAlso
                   Not instance._useDefaultCredentialsProxy AndAlso String.IsNullOrEmpty(instance._httpAccountName) Then
                    Return instance
                End If
            Next

            Dim util As HttpUtil = New HttpUtil(log)

            util.ConfigureHttpHandler(String.Empty, 0, False, False, False, preAuthenticate, preAuthenticate, String.Empty, String.Empty, String.Empty)
            _instances.Add(util)
            Return util
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns the shared handler that all of this instance's clients use; disposing it from
    ''' outside would break every cached client.
    ''' </summary>
    Public Function GetHttpHandler() As HttpClientHandler
        Return _httpHandler
    End Function

    ''' <summary>
    ''' Stores the connection settings, and if any differ from the stored ones, throws away the
    ''' handler and every cached client and builds a new handler. The Create overloads call it once,
    ''' right after construction; a fresh instance always gets a handler because _httpHandler starts
    ''' as Nothing.
    ''' </summary>
    Private Sub ConfigureHttpHandler(proxyServerHost As String, proxyServerPort As Integer, useSystemProxy As Boolean, useDefaultCredentialsProxy As Boolean, useCompression As Boolean, preAuthenticate As Boolean, useDefaultCredentials As Boolean, accountName As String, domain As String, password As String)

        _log.AddHeader1("ConfigureHttpHandler")
        _log.AddText($"proxyServerHost: {proxyServerHost}", True, "ConfigureHttpHandler")
        _log.AddText($"proxyServerPort: {proxyServerPort}", True, "ConfigureHttpHandler")
        _log.AddText($"useSystemProxy: {useSystemProxy}", True, "ConfigureHttpHandler")
        _log.AddText($"useDefaultCredentialsProxy: {useDefaultCredentialsProxy}", True, "ConfigureHttpHandler")
        _log.AddText($"useCompression: {useCompression}", True, "ConfigureHttpHandler")
        _log.AddText($"preAuthenticate: {preAuthenticate}", True, "ConfigureHttpHandler")
        _log.AddText($"useDefaultCredentials: {useDefaultCredentials}", True, "ConfigureHttpHandler")
        _log.AddText($"accountName: {accountName}", True, "ConfigureHttpHandler")
        _log.AddText($"domain: {domain}", True, "ConfigureHttpHandler")
        ' The password goes through Logfile.FormatPassword before logging; account and domain are
        ' logged as given.
        _log.AddText($"password: {Logfile.FormatPassword(password, "")}", True, "ConfigureHttpHandler")

        Dim recreate As Boolean = False

        ' .Net now uses TLS 1.3 by default, disable this as there are issues with openssl implementations.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

        ' VB string comparison treats Nothing as "", so a fresh instance given an empty host does
        ' not count as a change; only real differences set recreate.
        If proxyServerHost <> _proxyServerHost Then
            _log.AddText($"Value of proxyServerHost has changed: {proxyServerHost}", True, "ConfigureHttpHandler")
            recreate = True
        End If
        If proxyServerPort <> _proxyServerPort Then
            _log.AddText($"Value of proxyServerPort has changed: {proxyServerPort}", True, "ConfigureHttpHandler")
            recreate = True
        End If

        If useSystemProxy <> _useSystemProxy Then
            _log.AddText($"Value of useSystemProxy has changed: {useSystemProxy}", True, "ConfigureHttpHandler")
            recreate = True
        End If
        If useDefaultCredentialsProxy <> _useDefaultCredentialsProxy Then
            _log.AddText($"Value of useDefaultCredentialsProxy has changed: {useDefaultCredentialsProxy}", True, "ConfigureHttpHandler")
            recreate = True
        End If
        If useDefaultCredentials <> _useDefaultCredentials Then
            _log.AddText($"Value of useDefaultCredentials has changed: {useDefaultCredentials}", True, "ConfigureHttpHandler")
            recreate = True
        End If

        If useCompression <> _useCompression Then
            _log.AddText($"Value of useCompression has changed: {useCompression}", True, "ConfigureHttpHandler")
            recreate = True
        End If

        If preAuthenticate <> _preAuthenticate Then
            _log.AddText($"Value of preAuthenticate has changed: {preAuthenticate}", True, "ConfigureHttpHandler")
            recreate = True
        End If

        If accountName <> _httpAccountName Then
            _log.AddText("Value of accountName has changed.", True, "ConfigureHttpHandler")
            recreate = True
        End If

        If domain <> _httpDomain Then
            _log.AddText("Value of domain has changed.", True, "ConfigureHttpHandler")

            recreate = True
        End If

        If password <> _httpPassword Then
            _log.AddText("Value of password has changed.", True, "ConfigureHttpHandler")
            recreate = True
        End If

        ' The new values are stored before the handler is rebuilt, because the build below reads
        ' the fields rather than the arguments.
        _proxyServerHost = proxyServerHost
        _proxyServerPort = proxyServerPort
        _useSystemProxy = useSystemProxy
        _useDefaultCredentialsProxy = useDefaultCredentialsProxy
        _useDefaultCredentials = useDefaultCredentials
        _useCompression = useCompression
        _preAuthenticate = preAuthenticate
        _httpAccountName = accountName
        _httpDomain = domain
        _httpPassword = password

        Dim client As HttpClient

        ' Clients are disposed along with the handler because they were created over it with
        ' disposeHandler False; keeping them would leave them on a disposed handler.
        If recreate Then
            If _httpHandler IsNot Nothing Then
                _log.AddText("Disposing existing HttpClientHandler object.", True, "ConfigureHttpHandler")
                _httpHandler.Dispose()
            End If

            For Each kvp In _httpClients
                client = kvp.Value
                If client IsNot Nothing Then
                    _log.AddText($"Disposing existing HttpClient object for cache key {kvp.Key}.", True, "ConfigureHttpHandler")
                    client.Dispose()
                End If
            Next
            ' Clearing the cache makes the next GetHttpClient on each thread build a client over
            ' the new handler.
            _httpClients.Clear()
        End If

        If _httpHandler Is Nothing OrElse
           recreate Then
            Dim credentials As NetworkCredential

            _log.AddText("Creating new HttpHandler object and assiging certificate validation callback.", True, "ConfigureHttpHandler")
            ' The per-handler callback is an instance method, so certificate checks for these
            ' clients log to this instance's log.
            _httpHandler = New HttpClientHandler With {.ServerCertificateCustomValidationCallback = AddressOf ValidateCertificate2}

            If _preAuthenticate Then
                _httpHandler.PreAuthenticate = True
            End If

            If _useCompression Then
                _httpHandler.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            End If

            ' An explicit proxy host takes priority over the system proxy. With neither, UseProxy
            ' is left at the handler's default.
            If Not String.IsNullOrEmpty(_proxyServerHost) Then
                _log.AddText("Using proxy values provided.", True, "ConfigureHttpHandler")

                ' The explicit proxy always authenticates with the process's default credentials,
                ' whatever the account settings below.
                Dim proxy As WebProxy = (New WebProxy(_proxyServerHost, _proxyServerPort))
                proxy.UseDefaultCredentials = True
                _httpHandler.UseProxy = True
                _httpHandler.Proxy = proxy
            ElseIf _useSystemProxy Then
                _log.AddText("Using system proxy.", True, "ConfigureHttpHandler")

                _httpHandler.UseProxy = True

                If _useDefaultCredentialsProxy Then
                    ' This sets credentials on the static default proxy, a change that affects the
                    ' whole process and not only this handler.
                    WebRequest.DefaultWebProxy.Credentials = CredentialCache.DefaultNetworkCredentials
                End If
            End If

            ' Default credentials win over an explicit account; an account is applied only when
            ' default credentials are off.
            If useDefaultCredentials Then
                _log.AddText("Using Default Credentials.", True, "ConfigureHttpHandler")

                _httpHandler.UseDefaultCredentials = True

            ElseIf Not String.IsNullOrEmpty(accountName) Then
                _log.AddText("Adding network credentials.", True, "ConfigureHttpHandler")

                ' With an empty domain the two-argument constructor is used, so the credential
                ' carries no domain.
                If String.IsNullOrEmpty(domain) Then
                    _httpHandler.Credentials = New NetworkCredential(accountName, password)
                Else
                    _httpHandler.Credentials = New NetworkCredential(accountName, password, domain)
                End If
            End If
        End If
    End Sub

    Public Function GetHttpClient(timeout As TimeSpan) As HttpClient
        Return GetHttpClient(timeout, String.Empty)
    End Function

    Public Function GetHttpClient(timeout As TimeSpan, accessKey As String) As HttpClient
        Return GetHttpClient(timeout, accessKey, String.Empty)
    End Function

    ''' <summary>
    ''' Returns the cached client for the current thread and tag, creating it on first use. If the
    ''' timeout or access key differs from the last call on this instance, the existing client for
    ''' this key is replaced; clients under other keys are kept.
    ''' </summary>
    Public Function GetHttpClient(timeout As TimeSpan, accessKey As String, tag As String) As HttpClient

        If _log IsNot Nothing Then
            _log.AddHeader1("GetHttpClient")
            _log.AddText($"timeout: {timeout}", True, "GetHttpClient")
        End If

        Dim recreate As Boolean = False

        ' TimeSpan.CompareTo returns 0 only for identical durations. For example, 30 s followed by
        ' 60 s triggers a rebuild, and a later 60 s call does not.
        If timeout.CompareTo(_httpTimeout) <> 0 Then
            _log.AddText("Value of timeout has changed.", True, "GetHttpClient")
            recreate = True
        End If

        If accessKey <> _accessKey Then
            _log.AddText("Value of accessKey has changed.", True, "GetHttpClient")
            recreate = True
        End If

        _httpTimeout = timeout
        _accessKey = accessKey

        Dim threadId As String = Thread.CurrentThread.ManagedThreadId.ToString()
        ' Thread 7 with tag "" yields key "7()". The same thread with tag "sms" yields "7(sms)", a
        ' separate client with its own headers.
        Dim key As String = String.Format("{0}({1})", threadId, tag)
        Dim client As HttpClient = Nothing

        ' Locking the dictionary itself serializes cache access across threads using the same
        ' instance.
        SyncLock _httpClients
            _httpClients.TryGetValue(key, client)

            ' The stale client is disposed and removed first, so the Add below cannot hit a
            ' duplicate key.
            If recreate AndAlso client IsNot Nothing Then
                _log.AddText($"Disposing existing HttpClient object on thread {threadId}.", True, "GetHttpClient")
                client.Dispose()
                _httpClients.Remove(key)
            End If

            If client Is Nothing OrElse recreate Then
                _log.AddText($"Creating new HttpClient object on thread {threadId}.", True, "GetHttpClient")
                client = CreateHttpClient(timeout, accessKey, _log)
                _httpClients.Add(key, client)
            End If
        End SyncLock

        Return client
    End Function

    ''' <summary>
    ''' Builds an uncached client over the shared handler; the caller owns it and must dispose it,
    ''' which leaves the handler intact.
    ''' </summary>
    Public Function CreateHttpClient(timeout As TimeSpan, Optional log As Logfile = Nothing) As HttpClient
        Return CreateHttpClient(timeout, String.Empty, log)
    End Function
    Public Function CreateHttpClient(timeout As TimeSpan, accessKey As String, Optional log As Logfile = Nothing) As HttpClient

        If log IsNot Nothing Then
            log.AddText($"Creating new HttpClient object.", True, "CreateHttpClient")
        End If
        ' False keeps the handler alive when this client is disposed, so many clients can share
        ' it.
        Dim client As New HttpClient(_httpHandler, False)

        client.DefaultRequestHeaders.Add("Accept-Language", "en;q=0.8")
        client.DefaultRequestHeaders.Add("user-agent", "Mozilla/5.0 (MyID Authentication Server)")

        ' The access-key header is added only when a key is given; an empty key sends no header.
        If Not String.IsNullOrEmpty(accessKey) Then
            client.DefaultRequestHeaders.Add("access-key", accessKey)
        End If

        ' Zero or negative timeouts mean no limit; for example, TimeSpan.Zero gives an infinite
        ' timeout instead of an immediate failure.
        If timeout.TotalMilliseconds <= 0 Then
            client.Timeout = System.Threading.Timeout.InfiniteTimeSpan
        Else
            client.Timeout = timeout
        End If

        Return client
    End Function

    ''' <summary>
    ''' The timeout is in seconds and defaults to 15.
    ''' </summary>
    Public Function TestConnection(Optional timeout As Integer = 15) As Tuple(Of Boolean, String)
        Return TestConnection("https://licencing.vendor.example/api/licence/test/", timeout)
    End Function

    ''' <summary>
    ''' Returns (True, "") only when the server answers 200 with a body of "true" in any letter
    ''' case; every other outcome returns False with a readable reason.
    ''' </summary>
    Public Function TestConnection(url As String, Optional timeout As Integer = 15) As Tuple(Of Boolean, String)

        ' This takes the thread's cached client with an empty access key, so if the last call on
        ' this instance used a key, this thread's client is rebuilt without it.
        Dim client As HttpClient = GetHttpClient(TimeSpan.FromSeconds(timeout))

        Using request As New HttpRequestMessage(HttpMethod.Get, url)

            request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

            Try
                ' The async calls are waited on synchronously, so the calling thread blocks until
                ' the response or the timeout.
                Using response As HttpResponseMessage = client.SendAsync(request).GetAwaiter().GetResult()
                    If response.StatusCode = System.Net.HttpStatusCode.OK Then

                        Dim stream As Stream = response.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                        Dim content = New StreamReader(stream).ReadToEnd()

                        If content.ToLower() = "true" Then
                            Return Tuple.Create(True, String.Empty)
                        Else
                            Return Tuple.Create(False, $"Unexpected response: {content}")
                        End If
                    Else
                        Return Tuple.Create(False, $"Http Status Code: {response.StatusCode} {response.ReasonPhrase}")
                    End If
                End Using
            Catch ex As TaskCanceledException
                ' HttpClient reports its timeout as a TaskCanceledException, which is why this
                ' catch comes before the general one.
                Return Tuple.Create(False, "Request timed out trying to complete an http request.")
            Catch ex As Exception
                ' The message is taken from at most two levels of inner exceptions. For example,
                ' an HttpRequestException wrapping a WebException wrapping a SocketException
                ' reports the socket message.
                Dim msg As String
                If ex.InnerException Is Nothing Then
                    msg = ex.Message
                ElseIf ex.InnerException.InnerException Is Nothing Then
                    msg = ex.InnerException.Message
                Else
                    msg = ex.InnerException.InnerException.Message
                End If
                Return Tuple.Create(False, msg)
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Process-wide callback for ServicePointManager requests; for hosts on the list and all others
    ''' alike, it returns True only when the platform reported no SSL policy errors.
    ''' </summary>
    Private Shared Function ValidateCertificate(ByVal sender As Object, ByVal cert As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean

        Dim cert2 As X509Certificate2 = New X509Certificate2(cert)
        ' Takes the certificate's DNS name, without issuer names, in lower case so the suffix test
        ' against the list ignores letter case.
        Dim hostname As String = cert2.GetNameInfo(X509NameType.DnsName, False).ToLower()

        For Each domain In SecureDomains
            If hostname.EndsWith(domain) Then
                ' as we care about a valid domain and the policy applied to that domain, we need to ignore any chain errors.
                Return sslPolicyErrors = SslPolicyErrors.None
            End If
        Next

        'Other hostnames fall back to the standard certificate validation result.
        Return sslPolicyErrors = SslPolicyErrors.None

    End Function

    ''' <summary>
    ''' Per-handler version of ValidateCertificate that also logs the hostname, whether it matched
    ''' the list, and the policy errors.
    ''' </summary>
    Private Function ValidateCertificate2(ByVal sender As Object, ByVal cert As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean

        _log.AddHeader2("ValidateCertificate2")
        Dim cert2 As X509Certificate2 = New X509Certificate2(cert)
        Dim hostname As String = cert2.GetNameInfo(X509NameType.DnsName, False).ToLower()
        _log.AddText($"Validating certificate for hostname: {hostname}", True, "ValidateCertificate2")

        For Each domain In SecureDomains
            If hostname.EndsWith(domain) Then
                ' as we care about a valid domain and the policy applied to that domain, we need to ignore any chain errors.
                Dim result As Boolean = sslPolicyErrors = SslPolicyErrors.None
                _log.AddText($"Returning result for {hostname} which was found in the secure domains list. Policy errors: {sslPolicyErrors}, result: {result}", True, "ValidateCertificate2")
                Return result
            End If
        Next

        'Other hostnames fall back to the standard certificate validation result.
        _log.AddText($"Hostname {hostname} not in secure domain list. Policy errors: {sslPolicyErrors}", True, "ValidateCertificate2")
        ' The result is True only for SslPolicyErrors.None; any name mismatch, chain or
        ' missing-certificate error rejects the connection.
        Return sslPolicyErrors = SslPolicyErrors.None

    End Function

End Class
