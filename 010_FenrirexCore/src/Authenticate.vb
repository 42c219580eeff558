' Authenticates a RADIUS account and builds the reply data. It checks the inputs, loads the user
' with LoadProtected and passes the decision to VerifyRadiusUser. On AccessAccept it can add the
' user's PinGrid expiry date and, when the vault settings allow, an AD password decrypted with the
' server certificate. Unexpected errors become StatusServer, and the loaded user is disposed
' before returning.
Imports System.DirectoryServices
Imports System.Web
Imports System.Security.Cryptography
Imports System.DirectoryServices.AccountManagement
Imports Fenrirex.Common
Imports Fenrirex.AuthData.User
Imports Fenrirex.Enumerators
Imports System.Data.SqlClient
Imports Fenrirex.PolicyEngine

Partial Public Class Authenticate
#Region " Variables "
  Private Const StandardPinPhraseMessagePrefix As String = "Phrase: Please enter the "
  Private Const StandardPinPassMessagePrefix As String = "Pass:" & vbCrLf
  Private Const PushOtpLength As Integer = 6
  Private Const PushOtcMinLength As Integer = 5
  Private Const OathOtpLength As Integer = 6

  Private _log As Logfile
  Private _globalSettings As GlobalSettings
  Private _checkLicence As Boolean

  ''' <summary>
  ''' Holds Push, PinGrid, YubiKeyOtp, PinPass and PinPhrase, in that order.
  ''' </summary>
  Private Shared _priorityApplicationProviderValues As New List(Of ApplicationProviderLibraries) From {
    ApplicationProviderLibraries.Push,
    ApplicationProviderLibraries.PinGrid,
    ApplicationProviderLibraries.YubiKeyOtp,
    ApplicationProviderLibraries.PinPass,
    ApplicationProviderLibraries.PinPhrase
  }

  ''' <summary>
  ''' Holds the three Pin providers of the list above, in the same order, without Push and
  ''' YubiKeyOtp.
  ''' </summary>
  Private Shared _priorityPresendApplicationProviderValues As New List(Of ApplicationProviderLibraries) From {
    ApplicationProviderLibraries.PinGrid,
    ApplicationProviderLibraries.PinPass,
    ApplicationProviderLibraries.PinPhrase
  }

#End Region

#Region " Constructors "

  Public Sub New(log As Logfile, settings As GlobalSettings)
    If log Is Nothing Then Throw New ArgumentNullException("log")
    If settings Is Nothing Then Throw New ArgumentNullException("settings")

    _log = log
    _globalSettings = settings
  End Sub

  ''' <summary>
  ''' With the two-argument constructor, _checkLicence keeps its Boolean default of False.
  ''' </summary>
  Public Sub New(log As Logfile, settings As GlobalSettings, checkLicence As Boolean)
    ' Chaining to the other constructor keeps the null checks on log and settings for this
    ' overload too.
    Me.New(log, settings)
    _checkLicence = checkLicence
  End Sub

#End Region

  Public Function AuthenticateRadiusAccount(accountName As String, passcode As String, ByVal IPAddress As String, ByVal sourceIPAddress As String) As RadiusReturnData
    _log.AddHeader1("AuthenticateRadiusAccount")
    _log.AddText("Received Values           accountName: " & accountName, True, "AuthenticateRadiusAccount")
    _log.AddText("                             passcode: " & Logfile.FormatPassword(passcode, ""), True, "AuthenticateRadiusAccount")
    _log.AddText("                            IPAddress: " & IPAddress, True, "AuthenticateRadiusAccount")
    _log.AddText("                      sourceIPAddress: " & sourceIPAddress, True, "AuthenticateRadiusAccount")
    ' Starts as a reject with an empty AdPassword, so each early return gives a refusal and a
    ' non-null password string.
    Dim returnData = New RadiusReturnData With {.RadiusReturnCode = RadiusRfcCodes.AccessReject, .AdPassword = String.Empty}
    Dim radiusUser As User = Nothing

    If String.IsNullOrEmpty(accountName) Then
      _log.AddText($"Accountname is nothing. Returning {returnData.RadiusReturnCode}", True, "AuthenticateRadiusAccount")
      Return returnData
    End If

    ' An empty passcode is allowed only when RADIUS push MFA is on. For example, an empty passcode
    ' with push off returns AccessReject here.
    If String.IsNullOrEmpty(passcode) AndAlso Not _globalSettings.RadiusEnablePushMfa Then
      _log.AddText($"passcode is nothing and RADIUS Push is disabled. Returning {returnData.RadiusReturnCode}", True, "AuthenticateRadiusAccount")
      Return returnData
    End If

    If String.IsNullOrEmpty(IPAddress) Then
      _log.AddText($"IPAddress is nothing. Returning {returnData.RadiusReturnCode}", True, "AuthenticateRadiusAccount")
      Return returnData
    End If

    ' Any exception while building, loading or verifying the user is reported as StatusServer
    ' rather than AccessReject.
    Try
      _log.AddText("Creating new User ", True, "AuthenticateRadiusAccount")
      radiusUser = New User(accountName)
      _log.AddText("Core.User created. Starting LoadProtected.", True, "AuthenticateRadiusAccount")
      radiusUser.LoadProtected()
      _log.AddText("Core.User Loaded successfully.", True, "AuthenticateRadiusAccount")
      _log.AddText("Calling VerifyRadiusUser", True, "AuthenticateRadiusAccount")
      returnData.RadiusReturnCode = VerifyRadiusUser(radiusUser, passcode, IPAddress, sourceIPAddress)
      _log.AddText($"RadiusReturnCode: {returnData.RadiusReturnCode}", True, "AuthenticateRadiusAccount")
    Catch ex As Exception
      _log.AddText($"An unexpected error occurred calling VerifyRadiusUser. {ex}", True, "AuthenticateRadiusAccount")
      returnData.RadiusReturnCode = RadiusRfcCodes.StatusServer
      ' The null-conditional call covers an exception thrown by New User before radiusUser was
      ' assigned. The user is disposed here because the Return skips the Dispose at the end.
      radiusUser?.Dispose()
      _log.AddLineBlank()
      Return returnData
    End Try

    ' Expiry and vault data are added only for an accepted request. A rejected result returns with
    ' only the code and the empty AdPassword.
    If returnData.RadiusReturnCode = RadiusRfcCodes.AccessAccept Then
      _log.AddText($"RadiusExtensionsEnabled: {_globalSettings.RadiusExtensionsEnabled}", True, "AuthenticateRadiusAccount")
      If _globalSettings.RadiusExtensionsEnabled Then
        ' ToShortDateString formats the expiry date in the current culture's short date pattern.
        returnData.PasswordExpirationDate = radiusUser.PinGridMIPExpiryDate.ToShortDateString()
        _log.AddText($"PasswordExpirationDate: {returnData.PasswordExpirationDate}", True, "AuthenticateRadiusAccount")

        _log.AddText($"RadiusPasswordExtensionEnabled: {_globalSettings.RadiusPasswordExtensionEnabled}", True, "AuthenticateRadiusAccount")
        If _globalSettings.RadiusPasswordExtensionEnabled Then
          Try
            _log.AddText($"Password Vault Enabled: {_globalSettings.PasswordVaultEnabled}", True, "AuthenticateRadiusAccount")
            _log.AddText($"Fenrirex Server Certificate: {Not String.IsNullOrEmpty(_globalSettings.FenrirexServerCertificate)}", True, "AuthenticateRadiusAccount")
            _log.AddText($"User Password in Vault: {Not String.IsNullOrEmpty(radiusUser.OnlineVaultAdPassword)}", True, "AuthenticateRadiusAccount")
            ' All three must hold: the vault is enabled, a server certificate is configured, and
            ' the user has a stored vault password. If any is missing, AdPassword stays empty.
            If (_globalSettings.PasswordVaultEnabled AndAlso Not String.IsNullOrEmpty(_globalSettings.FenrirexServerCertificate) _
              AndAlso Not String.IsNullOrEmpty(radiusUser.OnlineVaultAdPassword)) Then
              Using asymCrypto As New AsymmetricCrypto
                ' The certificate is loaded, and then reloaded from the store, before
                ' DecryptString is called.
                asymCrypto.FromBase64Cert(_globalSettings.FenrirexServerCertificate)
                asymCrypto.ReloadCertificateFromStore()
                returnData.AdPassword = asymCrypto.DecryptString(radiusUser.OnlineVaultAdPassword)
                _log.AddText($"AdPassword: {Logfile.FormatPassword(returnData.AdPassword, "")}", True, "AuthenticateRadiusAccount")
              End Using
            End If
          Catch ex As Exception
            _log.AddText($"An unexpected error occurred accessing vault. {ex}", True, "AuthenticateRadiusAccount")
          End Try
        End If
      End If
    End If

    ' radiusUser cannot be Nothing here, because any failure before it was assigned already
    ' returned through the Catch block.
    radiusUser.Dispose()
    _log.AddText("Retuning RADIUS Data", True, "AuthenticateRadiusAccount")

    Return returnData
  End Function

End Class
