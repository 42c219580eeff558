' Builds and caches HttpClient objects that share one configured HttpClientHandler per set of
' proxy, compression and credential options, and checks server TLS certificates. The Create
' overloads search a shared, lock-guarded list of instances and return a match, or construct a new
' instance and build its handler with a single ConfigureHttpHandler call. GetHttpClient then hands
' out one HttpClient per calling thread and tag, and rebuilds it when the timeout or access key
' differs from the previous call on that instance. TestConnection uses such a client for a
' blocking GET that expects the body true. Both certificate callbacks accept a certificate exactly
' when the platform reports no SSL policy errors.
Imports System.Net.Http
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Threading


''' <summary>
''' Instances are meant to come from Create, which runs ConfigureHttpHandler; the plain constructors
''' leave _httpHandler unset.
''' </summary>
Public Class HttpUtil
    ''' <summary>
    ''' Per-instance cache of clients, keyed by thread id and tag as built in GetHttpClient; the
    ''' dictionary is also the lock object for that method.
    ''' </summary>
    Private _httpClients As Dictionary(Of String, HttpClient)
    ''' <summary>
    ''' Shared by every HttpClient this instance creates. Clients are built with disposeHandler
    ''' False, so disposing a client leaves the handler usable.
    ''' </summary>
    Private _httpHandler As HttpClientHandler
    ''' <summary>
    ''' Timeout from the most recent GetHttpClient call, compared on the next call to decide whether
    ''' to rebuild that caller's client.
    ''' </summary>
    Private _httpTimeout As TimeSpan
    ''' <summary>
    ''' Explicit account for the handler's NetworkCredential, where empty means none. Create
    ''' overloads compare these fields to choose a reusable instance.
    ''' </summary>
    Private _httpAccountName As String = String.Empty
    Private _httpDomain As String = String.Empty
    Private _httpPassword As String = String.Empty
    ''' <summary>
    ''' Starts as Nothing and 0. VB string equality treats Nothing as equal to an empty string, so
    ''' the = "" checks in Create match a fresh instance.
    ''' </summary>
    Private _proxyServerHost As String
    Private _proxyServerPort As Integer
    Private _useSystemProxy As Boolean
    Private _useDefaultCredentialsProxy As Boolean
    Private _useDefaultCredentials As Boolean
    Private _useCompression As Boolean
    Private _preAuthenticate As Boolean
    ''' <summary>
    ''' Access key from the most recent GetHttpClient call, tracked like _httpTimeout.
    ''' </summary>
    Private _accessKey As String = String.Empty
    ''' <summary>
    ''' Replaced by the constructor's log argument when one is given, so _log is never Nothing after
    ''' construction.
    ''' </summary>
    Private _log As Logfile = New Logfile()

    ''' <summary>
    ''' Host suffixes checked by both certificate callbacks. A match returns early, but with the
    ''' same no-policy-errors test used for every other host.
    ''' </summary>
    Public Shared ReadOnly SecureDomains As List(Of String) = New List(Of String) _
        From {"intercede.com",
        "vendor.example",
        "yubico.com",
        "vsms.net",
        "bulksms.co.uk",
        "bulksms.com",
        "2way.co.za",
        "clockworksms.com",
        "clickatell.com",
        "infobip.com",
        "sms-providers.com",
        "t-mmp.com",
        "mobilesasa.com",
        "jawalbsms.ws",
        "unifonic.com",
        "yamamah.com"}

    ''' <summary>
    ''' Process-wide cache of every instance made by Create. Entries are only ever added, so each
    ''' distinct option set gives one long-lived instance.
    ''' </summary>
    Private Shared _instances As New List(Of HttpUtil)
    ''' <summary>
    ''' Guards _instances so that two concurrent Create calls cannot both miss and then each add an
    ''' instance.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()


    ''' <summary>
    ''' Each construction reinstalls the process-wide certificate callback before the client cache
    ''' is created.
    ''' </summary>
    Public Sub New()
        ConfigureServicePointManager()
        _httpClients = New Dictionary(Of String, HttpClient)
    End Sub

    Public Sub New(log As Logfile)
        Me.New()
        If log IsNot Nothing Then
            _log = log
        End If
    End Sub


    ''' <summary>
    ''' Sets a callback on ServicePointManager, which affects connections across the whole process
    ''' and not only those from this class.
    ''' </summary>
    Public Shared Sub ConfigureServicePointManager()
        ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateCertificate
    End Sub

    ''' <summary>
    ''' Reuses a cached instance with no proxy or account whose flags match. preAuthenticate is also
    ''' passed as useDefaultCredentials, so True turns on the current user's credentials as well.
    ''' </summary>
    Public Shared Function Create(useCompression As Boolean, preAuthenticate As Boolean, Optional log As Logfile = Nothing) As HttpUtil
        SyncLock (_lock)
            ' Reuse requires an instance with no proxy and no explicit account, built with the same
            ' compression and preAuthenticate. The log argument is ignored when an
            ' instance is reused.
            For Each httpUtil2 In _instances
                If httpUtil2._useCompression = useCompression AndAlso httpUtil2._preAuthenticate = preAuthenticate AndAlso httpUtil2._useDefaultCredentials = preAuthenticate AndAlso httpUtil2._proxyServerHost = "" AndAlso httpUtil2._proxyServerPort = 0 AndAlso Not httpUtil2._useSystemProxy AndAlso Not httpUtil2._useDefaultCredentialsProxy AndAlso httpUtil2._httpAccountName = "" AndAlso httpUtil2._httpDomain = "" AndAlso httpUtil2._httpPassword = "" Then
                    Return httpUtil2
                End If
            Next
            Dim instance = New HttpUtil(log)
            instance.ConfigureHttpHandler("", 0, False, False, useCompression, preAuthenticate, preAuthenticate, String.Empty, String.Empty, String.Empty)
            _instances.Add(instance)
            Return instance
        End SyncLock
    End Function

    ''' <summary>
    ''' Matches only host, port, compression and preAuthenticate. With host "" and port 0, an
    ''' instance made by another overload with those values, including one with an account, can be
    ''' returned.
    ''' </summary>
    Public Shared Function Create(proxyServerHost As String, proxyServerPort As Integer, useCompression As Boolean, preAuthenticate As Boolean, Optional log As Logfile = Nothing) As HttpUtil
        SyncLock (_lock)
            For Each httpUtil2 In _instances
                If httpUtil2._proxyServerHost = proxyServerHost AndAlso httpUtil2._proxyServerPort = proxyServerPort AndAlso httpUtil2._useCompression = useCompression AndAlso httpUtil2._preAuthenticate = preAuthenticate Then
                    Return httpUtil2
                End If
            Next
            Dim instance = New HttpUtil(log)
            instance.ConfigureHttpHandler(proxyServerHost, proxyServerPort, False, False, useCompression, preAuthenticate, preAuthenticate, String.Empty, String.Empty, String.Empty)
            _instances.Add(instance)
            Return instance
        End SyncLock
    End Function

    ''' <summary>
    ''' Reuse needs matching proxy and option flags, an empty proxy host and an empty account name.
    ''' Domain and password are not compared here.
    ''' </summary>
    Public Shared Function Create(useSystemProxy As Boolean, useDefaultCredentialsProxy As Boolean, useCompression As Boolean, preAuthenticate As Boolean, Optional log As Logfile = Nothing) As HttpUtil
        SyncLock (_lock)
            For Each httpUtil2 In _instances
                If httpUtil2._useSystemProxy = useSystemProxy AndAlso httpUtil2._useDefaultCredentialsProxy = useDefaultCredentialsProxy AndAlso httpUtil2._useCompression = useCompression AndAlso httpUtil2._preAuthenticate = preAuthenticate AndAlso httpUtil2._proxyServerHost = "" AndAlso httpUtil2._httpAccountName = "" Then
                    Return httpUtil2
                End If
            Next
            Dim instance = New HttpUtil(log)
            instance.ConfigureHttpHandler("", 0, useSystemProxy, useDefaultCredentialsProxy, useCompression, preAuthenticate, preAuthenticate, String.Empty, String.Empty, String.Empty)
            _instances.Add(instance)
            Return instance
        End SyncLock
    End Function

    ''' <summary>
    ''' Reuse needs every flag and all three account values to match exactly. Proxy host and port
    ''' are not compared, because this overload always passes "" and 0.
    ''' </summary>
    Public Shared Function Create(useSystemProxy As Boolean, useDefaultCredentialsProxy As Boolean, useCompression As Boolean, preAuthenticate As Boolean, accountName As String, domain As String, password As String, Optional log As Logfile = Nothing) As HttpUtil
        SyncLock (_lock)
            For Each httpUtil2 In _instances
                If httpUtil2._useSystemProxy = useSystemProxy AndAlso httpUtil2._useDefaultCredentialsProxy = useDefaultCredentialsProxy AndAlso httpUtil2._useCompression = useCompression AndAlso httpUtil2._preAuthenticate = preAuthenticate AndAlso httpUtil2._httpAccountName = accountName AndAlso httpUtil2._httpDomain = domain AndAlso httpUtil2._httpPassword = password Then
                    Return httpUtil2
                End If
            Next
            Dim httpUtil1 = New HttpUtil(log)
            ' Default credentials are used only with preAuthenticate and no account. For example,
            ' True with "" gives True, while True with "svc" gives False and a NetworkCredential
            ' instead.
            Dim useDefaultCredentials As Boolean = preAuthenticate AndAlso String.IsNullOrEmpty(accountName)
            httpUtil1.ConfigureHttpHandler("", 0, useSystemProxy, useDefaultCredentialsProxy, useCompression, preAuthenticate, useDefaultCredentials, accountName, domain, password)
            _instances.Add(httpUtil1)
            Return httpUtil1
        End SyncLock
    End Function

    ''' <summary>
    ''' Matches only instances with compression on and preAuthenticate off, mirroring the fixed True
    ''' and False it passes when building a new instance.
    ''' </summary>
    <Obsolete("This method is going to be deleted! Use HttpUtil.Create(ProxyServerHost, proxyServerPort, useCompression, preAuthenticate) instead.")>
    Public Shared Function Create(proxyServerHost As String, proxyserverPort As Integer, log As Logfile) As HttpUtil
        SyncLock (_lock)
            For Each httpUtil2 In _instances
                If httpUtil2._proxyServerHost = proxyServerHost AndAlso httpUtil2._proxyServerPort = proxyserverPort AndAlso httpUtil2._useCompression AndAlso (Not httpUtil2._preAuthenticate) Then
                    Return httpUtil2
                End If
            Next
            Dim instance = New HttpUtil(log)
            instance.ConfigureHttpHandler(proxyServerHost, proxyserverPort, False, False, True, False, False, String.Empty, String.Empty, String.Empty)
            _instances.Add(instance)
            Return instance
        End SyncLock
    End Function

    <Obsolete("This method is going to be deleted! Use HttpUtil.Create(preAuthenticate, compression) instead")>
    Public Shared Function Create(preAuthenticate As Boolean, log As Logfile) As HttpUtil
        SyncLock (_lock)
            For Each httpUtil2 In _instances
                ' Only an instance with compression off, no proxy and no explicit account is reused.
                If Not httpUtil2._useCompression AndAlso httpUtil2._preAuthenticate = preAuthenticate AndAlso httpUtil2._proxyServerHost = "" AndAlso Not httpUtil2._useSystemProxy AndAlso Not httpUtil2._useDefaultCredentialsProxy AndAlso httpUtil2._httpAccountName = "" Then
                    Return httpUtil2
                End If
            Next
            Dim instance = New HttpUtil(log)
            ' Compression is off and preAuthenticate doubles as useDefaultCredentials, as in the
            ' first Create overload.
            instance.ConfigureHttpHandler("", 0, False, False, False, preAuthenticate, preAuthenticate, String.Empty, String.Empty, String.Empty)
            _instances.Add(instance)
            Return instance
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns Nothing for an instance built with New rather than Create.
    ''' </summary>
    Public Function GetHttpHandler() As HttpClientHandler
        Return _httpHandler
    End Function

    ''' <summary>
    ''' Compares each argument with its stored field, stores the arguments, then builds a handler if
    ''' anything differed or none exists yet. A change also disposes the old handler and every
    ''' cached client, so no client keeps a stale handler.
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
        _log.AddText($"password: {Logfile.FormatPassword(password, "")}", True, "ConfigureHttpHandler")

        Dim configurationHasChanged As Boolean = False

        ' Process-wide setting that enables TLS 1.0, 1.1 and 1.2 for ServicePointManager
        ' connections, applied again each time any instance is configured.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

        ' On a fresh instance the fields are Nothing, 0 and False, so default arguments report no
        ' change. The handler is still built below because _httpHandler is Nothing.
        If proxyServerHost <> _proxyServerHost Then
            _log.AddText("Value of proxyServerHost has changed: " & proxyServerHost, True, "ConfigureHttpHandler")
            configurationHasChanged = True
        End If
        If proxyServerPort <> _proxyServerPort Then
            _log.AddText("Value of proxyServerHost has changed: " & proxyServerPort, True, "ConfigureHttpHandler")
            configurationHasChanged = True
        End If
        If useSystemProxy <> _useSystemProxy Then
            _log.AddText("Value of useSystemProxy has changed: " & useSystemProxy, True, "ConfigureHttpHandler")
            configurationHasChanged = True
        End If
        If useDefaultCredentialsProxy <> _useDefaultCredentialsProxy Then
            _log.AddText("Value of useDefaultCredentialsProxy has changed: " & useDefaultCredentialsProxy, True, "ConfigureHttpHandler")
            configurationHasChanged = True
        End If
        If useDefaultCredentials <> _useDefaultCredentials Then
            _log.AddText("Value of useDefaultCredentials has changed: " & useDefaultCredentials, True, "ConfigureHttpHandler")
            configurationHasChanged = True
        End If
        If useCompression <> _useCompression Then
            _log.AddText("Value of useCompression has changed: " & useCompression, True, "ConfigureHttpHandler")
            configurationHasChanged = True
        End If
        If preAuthenticate <> _preAuthenticate Then
            _log.AddText("Value of preAuthenticate has changed: " & preAuthenticate, True, "ConfigureHttpHandler")
            configurationHasChanged = True
        End If
        If accountName <> _httpAccountName Then
            _log.AddText("Value of accountName has changed.", True, "ConfigureHttpHandler")
            configurationHasChanged = True
        End If
        If domain <> _httpDomain Then
            _log.AddText("Value of domain has changed.", True, "ConfigureHttpHandler")
            configurationHasChanged = True
        End If
        If password <> _httpPassword Then
            _log.AddText("Value of password has changed.", True, "ConfigureHttpHandler")
            configurationHasChanged = True
        End If

        ' Fields are stored before the handler is built because the code below reads
        ' _preAuthenticate, _useCompression and the proxy fields.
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

        If (configurationHasChanged) Then
            If _httpHandler IsNot Nothing Then
                _log.AddText("Disposing existing HttpClientHandler object.", True, "ConfigureHttpHandler")
                _httpHandler.Dispose()
            End If
            For Each kvp As KeyValuePair(Of String, HttpClient) In _httpClients
                Dim client = kvp.Value
                If client IsNot Nothing Then
                    _log.AddText($"Disposing existing HttpClient object for cache key {kvp.Key}.", True, "ConfigureHttpHandler")
                    client.Dispose()
                End If
            Next
            ' Clearing the cache makes GetHttpClient create new clients bound to the new handler.
            _httpClients.Clear()
        End If

        If _httpHandler Is Nothing OrElse configurationHasChanged Then
            _log.AddText("Creating new HttpHandler object and assiging certificate validation callback.", True, "ConfigureHttpHandler")
            ' This per-instance callback applies to the handler's connections and writes to this
            ' instance's log.
            _httpHandler = New HttpClientHandler() With {.ServerCertificateCustomValidationCallback = AddressOf ValidateCertificate2}

            If _preAuthenticate Then
                _httpHandler.PreAuthenticate = True
            End If
            If _useCompression Then
                _httpHandler.AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate
            End If
            ' An explicit host takes priority over useSystemProxy, and its WebProxy always uses
            ' the current user's credentials, whatever useDefaultCredentialsProxy says.
            If Not String.IsNullOrEmpty(_proxyServerHost) Then
                _log.AddText("Using proxy values provided.", True, "ConfigureHttpHandler")
                Dim myProxy = New WebProxy(_proxyServerHost, _proxyServerPort)
                myProxy.UseDefaultCredentials = True
                _httpHandler.UseProxy = True
                _httpHandler.Proxy = myProxy
            ElseIf _useSystemProxy Then
                _log.AddText("Using system proxy.", True, "ConfigureHttpHandler")
                _httpHandler.UseProxy = True
                If _useDefaultCredentialsProxy Then
                    WebRequest.DefaultWebProxy.Credentials = CredentialCache.DefaultNetworkCredentials
                End If
            End If

            ' Default credentials end the method, so any account name is ignored in that case.
            ' From the fourth Create overload both cannot be set, because useDefaultCredentials is
            ' False whenever an account name is given.
            If useDefaultCredentials Then
                _log.AddText("Using Default Credentials.", True, "ConfigureHttpHandler")
                _httpHandler.UseDefaultCredentials = True
                Return
            End If

            If Not String.IsNullOrEmpty(accountName) Then
                _log.AddText("Adding network credentials.", True, "ConfigureHttpHandler")
                ' An empty domain gives the two-argument NetworkCredential; otherwise the domain
                ' is included.
                If String.IsNullOrEmpty(domain) Then
                    _httpHandler.Credentials = New NetworkCredential(accountName, password)
                Else
                    _httpHandler.Credentials = New NetworkCredential(accountName, password, domain)
                End If
                Return
            End If
        End If
    End Sub

    ''' <summary>
    ''' No access key means no access-key header, and the empty tag gives a cache key such as "5()"
    ''' on thread 5.
    ''' </summary>
    Public Function GetHttpClient(timeout As TimeSpan) As HttpClient
        Return GetHttpClient(timeout, String.Empty)
    End Function

    Public Function GetHttpClient(timeout As TimeSpan, accessKey As String) As HttpClient
        Return GetHttpClient(timeout, accessKey, String.Empty)
    End Function

    ''' <summary>
    ''' Returns one cached client per thread id and tag; for example, thread 5 with tag "abc" uses
    ''' key "5(abc)". Timeout and access key are tracked per instance rather than per key.
    ''' Alternating values such as 10 s, 20 s, 10 s therefore rebuild the caller's client on every
    ''' call.
    ''' </summary>
    Public Function GetHttpClient(timeout As TimeSpan, accessKey As String, tag As String) As HttpClient
        If _log IsNot Nothing Then
            _log.AddHeader1("GetHttpClient")
            _log.AddText($"timeout: {timeout}", True, "GetHttpClient")
        End If

        ' Locking the dictionary stops threads that share this instance from racing on
        ' TryGetValue, Remove and Add.
        SyncLock _httpClients
            Dim configurationHasChanged As Boolean = False
            If timeout.CompareTo(_httpTimeout) <> 0 Then
                _log.AddText("Value of timeout has changed.", True, "GetHttpClient")
                configurationHasChanged = True
            End If
            If accessKey <> _accessKey Then
                _log.AddText("Value of accessKey has changed.", True, "GetHttpClient")
                configurationHasChanged = True
            End If

            _httpTimeout = timeout
            _accessKey = accessKey

            Dim threadId As String = Thread.CurrentThread.ManagedThreadId.ToString()
            Dim cacheKey As String = $"{threadId}({tag})"

            Dim client As HttpClient = Nothing
            _httpClients.TryGetValue(cacheKey, client)

            ' Only this key's client is replaced; clients cached under other keys keep the
            ' settings they were built with.
            If (configurationHasChanged) Then
                If client IsNot Nothing Then
                    _log.AddText($"Disposing existing HttpClient object on thread {threadId}.", True, "GetHttpClient")
                    client.Dispose()
                    _httpClients.Remove(cacheKey)
                End If
            End If

            If client Is Nothing OrElse configurationHasChanged Then
                _log.AddText($"Creating new HttpClient object on thread {threadId}.", True, "GetHttpClient")
                client = CreateHttpClient(timeout, accessKey, _log)
                ' Add cannot hit a duplicate key, because either nothing was found or the old
                ' entry was just removed.
                _httpClients.Add(cacheKey, client)
            End If

            Return client
        End SyncLock
    End Function

    Public Function CreateHttpClient(timeout As TimeSpan, Optional log As Logfile = Nothing) As HttpClient
        Return CreateHttpClient(timeout, String.Empty, log)
    End Function

    ''' <summary>
    ''' Not cached, so the caller owns the returned client. It uses the shared handler with
    ''' disposeHandler False; an instance built with New instead of Create has no handler at this
    ''' point.
    ''' </summary>
    Public Function CreateHttpClient(timeout As TimeSpan, accessKey As String, Optional log As Logfile = Nothing) As HttpClient

        If log IsNot Nothing Then log.AddText("Creating new HttpClient object.", True, "CreateHttpClient")

        Dim client = New HttpClient(_httpHandler, False)
        ' Default headers are sent with every request made through this client.
        client.DefaultRequestHeaders.Add("Accept-Language", "en;q=0.8")
        client.DefaultRequestHeaders.Add("user-agent", "Mozilla/5.0 (MyID Authentication Server)")
        If Not String.IsNullOrEmpty(accessKey) Then
            client.DefaultRequestHeaders.Add("access-key", accessKey)
        End If
        ' A timeout argument of zero or less gives an infinite timeout; for example,
        ' GetHttpClient(TimeSpan.Zero) gives a client that waits forever.
        If timeout.TotalMilliseconds <= 0 Then
            client.Timeout = Threading.Timeout.InfiniteTimeSpan
        Else
            client.Timeout = timeout
        End If

        Return client
    End Function

    ''' <summary>
    ''' Uses a fixed test endpoint with a default of 15 seconds.
    ''' </summary>
    Public Function TestConnection(Optional timeout As Integer = 15) As Tuple(Of Boolean, String)
        Return TestConnection("https://licencing.vendor.example/api/licence/test/", timeout)
    End Function

    ''' <summary>
    ''' Returns (True, "") only for a 200 response whose body is true in any letter case; every
    ''' other outcome returns False with a message. A timeout of 0 seconds gives an infinite wait.
    ''' </summary>
    Public Function TestConnection(url As String, Optional timeout As Integer = 15) As Tuple(Of Boolean, String)
        ' Uses this thread's cached client with an empty tag and access key, so the call can
        ' replace a client this thread got earlier with another timeout or key.
        Dim client As HttpClient = GetHttpClient(TimeSpan.FromSeconds(timeout))

        Using request As New HttpRequestMessage(HttpMethod.Get, url)
            request.Headers.Accept.Add(New System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))

            Try
                ' GetAwaiter().GetResult blocks and rethrows the original exception rather than an
                ' AggregateException, so the Catch blocks below see TaskCanceledException
                ' directly.
                Using response As HttpResponseMessage = client.SendAsync(request).GetAwaiter().GetResult()
                    If response.StatusCode = HttpStatusCode.OK Then
                        Dim s = response.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                        Dim reader = New System.IO.StreamReader(s)
                        Dim responseText = reader.ReadToEnd()

                        ' The comparison ignores case but not whitespace: "TRUE" passes, but
                        ' "true" followed by a newline does not.
                        If responseText.ToLower() = "true" Then
                            Return Tuple.Create(True, String.Empty)
                        End If
                        Return Tuple.Create(False, $"Unexpected response: {responseText}")
                    Else
                        Return Tuple.Create(False, $"Http Status Code: {response.StatusCode} {response.ReasonPhrase}")
                    End If
                End Using
            Catch tex As TaskCanceledException
                ' HttpClient reports its timeout as a TaskCanceledException, so a timeout returns
                ' this fixed text instead of the exception message.
                Return Tuple.Create(False, "Request timed out trying to complete an http request.")
            Catch ex As Exception
                ' Reports the innermost message up to two levels deep. For example, an
                ' HttpRequestException wrapping a WebException wrapping a socket error yields the
                ' socket error's text.
                Dim exMessage As String
                If ex.InnerException Is Nothing Then
                    exMessage = ex.Message
                ElseIf (ex.InnerException.InnerException Is Nothing) Then
                    exMessage = ex.InnerException.Message
                Else
                    exMessage = ex.InnerException.InnerException.Message
                End If
                Return Tuple.Create(False, exMessage)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Installed on ServicePointManager. It returns True exactly when sslPolicyErrors is None,
    ''' whether or not the hostname matches SecureDomains.
    ''' </summary>
    Private Shared Function ValidateCertificate(sender As Object, cert As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        Dim cert2 = New X509Certificate2(cert)
        ' GetNameInfo with DnsName reads the certificate's DNS name, and EndsWith then does a
        ' suffix match, so "a.b.com" matches an entry "b.com".
        Dim hostname = cert2.GetNameInfo(X509NameType.DnsName, False).ToLower()

        For Each domain In SecureDomains
            If hostname.EndsWith(domain) Then
                Return sslPolicyErrors = SslPolicyErrors.None
            End If
        Next

        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Instance method so that it can write to this instance's log. It reaches the same decision as
    ''' ValidateCertificate for any certificate.
    ''' </summary>
    Private Function ValidateCertificate2(sender As Object, cert As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        _log.AddHeader2("ValidateCertificate2")

        Dim cert2 = New X509Certificate2(cert)
        Dim hostname = cert2.GetNameInfo(X509NameType.DnsName, False).ToLower()

        _log.AddText($"Validating certificate for hostname: {hostname}", True, "ValidateCertificate2")

        For Each domain In SecureDomains
            If hostname.EndsWith(domain) Then
                Dim returnValue = sslPolicyErrors = SslPolicyErrors.None
                _log.AddText($"Returning result for {hostname} which was found in the secure domains list. Policy errors: {sslPolicyErrors}, result: {returnValue}", True, "ValidateCertificate2")
                Return returnValue
            End If
        Next

        Dim defaultResult = sslPolicyErrors = SslPolicyErrors.None
        _log.AddText($"Hostname {hostname} not in secure domain list. Policy errors: {sslPolicyErrors}, result: {defaultResult}", True, "ValidateCertificate2")

        Return defaultResult
    End Function

End Class
