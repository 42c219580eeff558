Imports System.Diagnostics
Imports System.Xml
Imports System.Reflection
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Fenrirex.Core.Licensing.Data
Imports Newtonsoft.Json

Namespace Licensing
''' <summary>
''' Keeps one set of state per product (PSM and MFA): settings, parsed details, usage tracking and a
''' cached validity result. The Psm/Mfa getters choose between these paired fields, and the
''' validation and online-licensing methods work on the fields they return. Call one of the Load
''' overloads or UpdateLicenceXml before anything else. Until then the fields are Nothing, so most
''' members fail with a NullReferenceException or return Nothing.
''' </summary>
Public Class LicenceManager

#Region " ENUMS / CONSTANTS "

  ''' <summary>
  ''' Base address for the licensing API. Activation, usage, upgrade lookup and licence download
  ''' each add their own route after it.
  ''' </summary>
  Private Const LICENCING_API_ENDPOINT As String = "https://licencing.fenrirex.example/api"
  ''' <summary>
  ''' The {0} placeholder is not filled in here. The name is passed unformatted to the shared
  ''' GetLogfile call in InitialiseLog.
  ''' </summary>
  Private Const LogfileName = "FenrirexLicenceManager-{0}.log"

#End Region

#Region " MEMBERS "

  'Storage of the library objects (new objects)
  Private _psmSettings As LicenceSettings
  ''' <summary>
  ''' Rebuilt on each Load and replaced by UpdateLicenceXml or ActivateProduct. Save persists
  ''' whatever this object holds at that moment.
  ''' </summary>
  Private _mfaSettings As LicenceSettings
  ''' <summary>
  ''' Parsed view of the installed licence (product name, key, expiry, grace periods). It stays
  ''' Nothing until a licence is present, and RemoveLicence clears it again.
  ''' </summary>
  Private _psmDetails As LicenceDetails
  Private _mfaDetails As LicenceDetails
  ''' <summary>
  ''' Kept across reloads. Load and UpdateLicenceXml only push the new quantity into an existing
  ''' object, so usage state is not reset when the licence is refreshed.
  ''' </summary>
  Private _psmUsage As LicenceUsage
  Private _mfaUsage As LicenceUsage
  Private _globalSettings As GlobalSettings
  ''' <summary>
  ''' Three states. Nothing means "not computed yet", and LicenceValidated then runs ValidateLicence
  ''' and stores the result. Both Load overloads set it back to Nothing. RemoveLicence forces it to
  ''' False.
  ''' </summary>
  Private _psmIsValidLicence As Boolean?
  Private _mfaIsValidLicence As Boolean?
  ''' <summary>
  ''' Created once in the constructor with the same log object. Every SendLicenceAlert call in this
  ''' class goes through it.
  ''' </summary>
  Private _alertManager As AlertManager

  ''' <summary>
  ''' Assigned once by InitialiseLog. Almost every method writes to it without a null check, so the
  ''' constructor must set it before anything else runs.
  ''' </summary>
  Private _log As Logfile

  ''' <summary>
  ''' When True, ValidateLicence still runs the expiry, reporting-grace and usage checks, but
  ''' returns success without calling ActivationStatusValid. The activation event-log entries and
  ''' alerts are then never raised.
  ''' </summary>
  Public Property SkipActivation As Boolean

#End Region

#Region " NEW SIGNATURES "

  ''' <summary>
  ''' The log has to be initialised before the alert manager is created, because the alert manager
  ''' receives _log. If the event source or log file cannot be set up, InitialiseLog throws and no
  ''' manager is constructed. No licence state is loaded here.
  ''' </summary>
  Sub New()

    InitialiseLog()
    _log.AddHeader1("New LicenceManager")
    _log.AddText("Creating new Alert Manager", True)
    _alertManager = New AlertManager(_log)
    _log.AddLineBlank()

  End Sub
#End Region

#Region " SETTINGS & OBJECTS "

  'Called after an updated licence details have been provided
  Public Sub Load(ByVal globalSettings As GlobalSettings)

    ' Builds both products' settings from the global settings. Details and usage objects are
    ' created only for products whose settings report a licence. A product without one keeps
    ' whatever details and usage it had from an earlier load, because those fields are not cleared
    ' here.
    _log.AddHeader1("Load")
    _log.AddText("Received Values " &
                 String.Format("globalSettings exists: {0}", globalSettings IsNot Nothing), True)

    ' Any failure inside this block, including a Nothing globalSettings being dereferenced on the
    ' next lines, is logged in full and rethrown as an ApplicationException that carries only the
    ' original message.
    Try

      _globalSettings = globalSettings
      _log.AddText("New MfaLicenceXML: " & _globalSettings.MfaLicenceXML, True)
      _log.AddText("New PsmLicenceXML: " & _globalSettings.PsmLicenceXML, True)

      _globalSettings = globalSettings
      _log.AddText("Loading PSM Licence objects", True)
      _psmSettings = New LicenceSettings(LicenceProducts.Psm, _globalSettings)

      _log.AddText("Loading MFA Licence objects", True)
      _mfaSettings = New LicenceSettings(LicenceProducts.Mfa, _globalSettings)

      _log.AddText("Loading Licence Detail and usage objects", True)

      _log.AddText("_mfaSettings.HasLicence: " & _mfaSettings.HasLicence, True)
      ' The details are re-parsed from the settings on every load, so LastUpdate and Quantity
      ' reflect the current XML. The existing usage object is not replaced, so earlier usage
      ' counts stay in place.
      If _mfaSettings.HasLicence = True Then

        _mfaDetails = New LicenceDetails(_mfaSettings)
        _log.AddText($"_mfaDetails.LastUpdate: {_mfaDetails.LastUpdate}", True)

        ' First load for this product: create the usage tracker. Later loads only update its
        ' licence quantity.
        If _mfaUsage Is Nothing Then
          _log.AddText("Creating New LicenceUsage for MFA", True)

          _mfaUsage = New LicenceUsage(_mfaDetails)
        Else
          _log.AddText("Updating Licence Quantity for MFA", True)
          _mfaUsage.UpdateLicenceQuantity(_mfaDetails.Quantity)
        End If
      End If

      _log.AddText("_psmSettings.HasLicence: " & _psmSettings.HasLicence, True)
      If _psmSettings.HasLicence = True Then

        _psmDetails = New LicenceDetails(_psmSettings)
        _log.AddText($"_psmDetails.LastUpdate: {_psmDetails.LastUpdate}", True)

        If _psmUsage Is Nothing Then
          _log.AddText("Creating New LicenceUsage for PSM", True)
          _psmUsage = New LicenceUsage(_psmDetails)
        Else
          _log.AddText("Updating Licence Quantity for PSM", True)
          _psmUsage.UpdateLicenceQuantity(_psmDetails.Quantity)
        End If
      End If

    Catch ex As Exception
      _log.AddText("An unexpected error occurred loading an xml licence file. " & ex.ToString, True)
      ' The rethrown exception does not wrap the original one. The stack trace is only available
      ' from the log line above.
      Throw New ApplicationException("An unexpected error occurred loading an xml licence file. " & ex.Message)
    End Try

    'Reset the IsValidLicence flag which lazy loads when checking licence validity so it is recalculated next time
    _mfaIsValidLicence = Nothing
    ' Reached only when the try block succeeds. After a failed load the previous cached validity
    ' results remain in place.
    _psmIsValidLicence = Nothing

    _log.AddLineBlank()

  End Sub

  'Called after an updated licence details have been provided
  Public Sub Load(ByVal mfaSettings As LicenceSettings, ByVal psmSettings As LicenceSettings)

    ' Takes settings that are already built. Unlike the other overload, it does not change
    ' _globalSettings and does not create or update usage objects. ValidateLicence reads the usage
    ' object, so one must exist from an earlier load.
    _log.AddHeader1("Load")
    _log.AddText("Received Values " &
                 String.Format("   mfaSettings exists: {0}", mfaSettings IsNot Nothing), True)
    _log.AddText(String.Format("                   psmSettings exists: {0}", psmSettings IsNot Nothing), True)

    _mfaSettings = mfaSettings
    _psmSettings = psmSettings

    ' The null-conditional comparison gives Nothing when mfaSettings is Nothing, and If treats
    ' that as False. A missing product is skipped and its old details are kept.
    If mfaSettings?.HasLicence = True Then
      _mfaDetails = New LicenceDetails(mfaSettings)
    End If

    If psmSettings?.HasLicence = True Then
      _psmDetails = New LicenceDetails(psmSettings)
    End If

    'Reset the IsValidLicence flag which lazy loads when checking licence validity so it is recalculated next time
    _mfaIsValidLicence = Nothing
    _psmIsValidLicence = Nothing

    _log.AddLineBlank()

  End Sub

  ''' <summary>
  ''' Parses the same XML twice: once as details, to learn which product it licenses, and once as
  ''' settings tied to the current global settings. The fields for that product are replaced and the
  ''' product is returned. For a product other than Psm or Mfa, no branch matches, nothing is stored
  ''' and the product is still returned. UpdateLicenceFromCloud relies on this. The cached validity
  ''' flags are not reset here.
  ''' </summary>
  Public Function UpdateLicenceXml(ByVal xmlString As String) As LicenceProducts

    _log.AddHeader1("UpdateLicenceXml")
    _log.AddText("Received Values " &
                 String.Format("     xmlString exists: {0}", xmlString), True)

    ' The product is decided by the XML content, not by the caller. A PSM licence passed here
    ' always lands in the PSM fields.
    Dim newDetails As LicenceDetails = New LicenceDetails(xmlString)
    Dim newSettings As LicenceSettings = New LicenceSettings(_globalSettings, xmlString)

    _log.AddText("product: " & newDetails.LicenceProduct().ToString, True)
    Select Case newDetails.LicenceProduct()

      Case LicenceProducts.Psm
        ' The details are assigned only when the new settings report a licence. Otherwise the
        ' method throws and leaves all PSM state as it was.
        If newSettings.HasLicence = True Then
          'Update the psm settings so something gets saved in the service in case it crashes
          _psmSettings = newSettings

          'Update the Details and usage for reporting
          _psmDetails = newDetails
          ' Same pattern as in Load: reuse the existing usage tracker and only change its
          ' quantity, so counts carry over to the new licence.
          If _psmUsage Is Nothing Then
            _psmUsage = New LicenceUsage(_psmDetails)
          Else
            _psmUsage.UpdateLicenceQuantity(newDetails.Quantity)
          End If
        Else
          _log.AddText("Throwing exception: Unable to load Psm licence from XML provided.", True)
          Throw New ApplicationException("Unable to load Psm licence from XML provided.")
        End If

      Case LicenceProducts.Mfa
        ' Mirrors the PSM branch above for MFA: either commit settings, details and usage
        ' together, or throw and change nothing.
        If newSettings.HasLicence = True Then
          'Update the mfa settings so something gets saved in the service in case it crashes
          _mfaSettings = newSettings

          'Update the Details and usage for reporting
          _mfaDetails = newDetails
          If _mfaUsage Is Nothing Then
            _mfaUsage = New LicenceUsage(_mfaDetails)
          Else
            _mfaUsage.UpdateLicenceQuantity(newDetails.Quantity)
          End If
        Else
          _log.AddText("Throwing exception: Unable to load Mfa licence from XML provided.", True)
          Throw New ApplicationException("Unable to load Mfa licence from XML provided.")
        End If

    End Select

    _log.AddText(String.Format("Returning: {0}", newDetails.LicenceProduct), True)
    _log.AddLineBlank()

    ' LicenceProduct is read again from the parsed details. This value is what tells callers which
    ' product was updated.
    Return newDetails.LicenceProduct

  End Function

#End Region

#Region " LICENCE VALIDATION FUNCTIONS "

  ''' <summary>
  ''' Returns False when no activation code is stored, because returnVal keeps its default.
  ''' Otherwise it rebuilds an Activation from the licence key and directory id and lets it check
  ''' the stored code. The details object is dereferenced only when a code exists, so a code without
  ''' loaded details throws.
  ''' </summary>
  Public Function VerifyActivationCode(ByVal product As LicenceProducts) As Boolean

    _log.AddHeader1("VerifyActivationCode")
    _log.AddText("Received Values " &
                 String.Format("              product: {0}", product), True)

    Dim returnVal As Boolean

    Dim licenceDetails As LicenceDetails = GetLicenceDetails(product)
    Dim licenceSettings As LicenceSettings = GetLicenceSettings(product)
    Dim productName As String = GetProductName(product)

    'Nothing to check if none provided
    If String.IsNullOrEmpty(licenceSettings.ActivationCode) Then
      _log.AddText("Activation Code does not exist.", True)
    Else
      ' The code is verified against the pair of licence key and directory id. Changing either one
      ' makes a previously valid code fail.
      Dim activation As New Activation(licenceDetails.LicenceKey, licenceSettings.DirectoryId)
      _log.AddText("RegistrationId: " & activation.RegistrationId, True)
      _log.AddText("DirectoryId: " & activation.DirectoryId, True)
      _log.AddText("ActivationCode: " & licenceSettings.ActivationCode, True)

      If activation.VerifyActivationCode(licenceSettings.ActivationCode) = True Then
        _log.AddText("Activation Code is valid.", True)
        returnVal = True
      Else
        _log.AddText("Activation Code is invalid.", True)
        returnVal = False
      End If
    End If

    _log.AddText("Return: " & returnVal, True)
    _log.AddLineBlank()

    Return returnVal
  End Function

  'See if a licence has been activated. Return FALSE if no activation code, the activation code does not match the licence key or the activation grace period has expired.
  Public Function ActivationStatusValid(ByVal product As LicenceProducts) As Boolean

    ' Decides in this order. An offline licence passes. A missing code passes only while the
    ' activation grace period is running. A present code must verify. Each outcome writes an event
    ' with its own id, and the failures also send an alert, so these messages are raised again on
    ' every call.
    _log.AddHeader1("ActivationStatusValid")
    _log.AddText("Received Values " &
                 String.Format("              product: {0}", product), True)

    Dim returnVal As Boolean

    Dim licenceDetails As LicenceDetails = GetLicenceDetails(product)
    Dim licenceSettings As LicenceSettings = GetLicenceSettings(product)
    Dim productName As String = GetProductName(product)

    'Offline licences have no activation code and so have already passed the activation check
    If licenceDetails.Offline = True Then
      ' Offline licences skip every activation check. This informational event is written on each
      ' call.
      EventLog.WriteEntry(EventLogs.FenrirexCore,
                          String.Format("The licence for {0} does not require activation as it is an offline licence.", productName),
                          EventLogEntryType.Information,
                          1764)
      _log.AddText("Offline licence. No activation required.", True)
      returnVal = True
    Else

      _log.AddText("ActivationCode: " & licenceSettings.ActivationCode, True)
      'Check for an activation code. If missing, see if it is out of the grace period
      If String.IsNullOrEmpty(licenceSettings.ActivationCode) Then
        ' This warning and alert are raised on every check while no code is stored, even while
        ' still inside the grace period.
        EventLog.WriteEntry(EventLogs.FenrirexCore,
                            String.Format("The licence for {0} has not been activated.", productName),
                            EventLogEntryType.Warning,
                            2772)
        'Send an alert to say the licence has not been activated
        _alertManager.SendLicenceAlert(String.Format("The licence for {0} has not been activated.", productName), EventLogEntryType.Warning)
        _log.AddText(String.Format("The licence for {0} has not been activated.", productName), True)

        'Check if within grace period.
        If licenceDetails.ActivationGracePeriodExpired = True Then
          'Send an alert to say the licence grace period has expired
          EventLog.WriteEntry(EventLogs.FenrirexCore,
                              String.Format("Licence check for {0} failed. Activation grace period has expired.", productName),
                              EventLogEntryType.Warning,
                              2774)
          ' Once the grace period has ended without activation, the licence is treated as invalid
          ' even if the licence itself has not expired.
          _alertManager.SendLicenceAlert(String.Format("Licence check for {0} failed. Activation grace period has expired.", productName), EventLogEntryType.Warning)

          ' Math.Abs shows the remaining-days value as a count of days already passed. For
          ' example, a value of -3 is logged as "expired 3 days ago".
          _log.AddText("Licence check failed. The activation grace period expired " & Math.Abs(licenceDetails.ActivationGracePeriodDaysRemaining()) & " days ago.", True)
          returnVal = False
        Else
          ' The event-log warning is written on every check inside the grace period. The alert
          ' below is sent only inside the shorter warning window.
          EventLog.WriteEntry(EventLogs.FenrirexCore,
                              String.Format("Activation for {0} must be completed within {1} days.", productName, licenceDetails.ActivationGracePeriodDaysRemaining),
                              EventLogEntryType.Warning,
                              2785)
          'Send a warning about the licence activation
          If licenceDetails.InActivationGraceWarningPeriod() = True Then
            _alertManager.SendLicenceAlert(String.Format("Activation for {0} must be completed within {1} days.", productName, licenceDetails.ActivationGracePeriodDaysRemaining), EventLogEntryType.Warning)
          End If

          _log.AddText("Activation grace period days remaining: " & licenceDetails.ActivationGracePeriodDaysRemaining(), True)
          ' Still within the grace period, so the product counts as activated for now.
          returnVal = True
        End If
      Else
        'If the activation code is invalid then raise an event to report it
        If VerifyActivationCode(product) = True Then
          returnVal = True
        Else
          returnVal = False
          EventLog.WriteEntry(EventLogs.FenrirexCore,
                              String.Format("Licence activation check for {0} failed. The activation code is invalid.", productName),
                              EventLogEntryType.Warning,
                              2773)
          'Send an alert to say the activation is invalid
          _alertManager.SendLicenceAlert(String.Format("Licence activation check for {0} failed. The activation code is invalid.", productName), EventLogEntryType.Warning)
        End If

      End If
    End If

    _log.AddText("Return: " & returnVal, True)
    _log.AddLineBlank()

    Return returnVal

  End Function

  ''' <summary>
  ''' Persists only the in-memory settings for the product. ActivateProduct and UpdateLicenceXml
  ''' change settings without saving, so callers must call this afterwards for the change to survive
  ''' a restart.
  ''' </summary>
  Public Sub Save(ByVal product As LicenceProducts)

    _log.AddHeader1("Save")
    _log.AddText("Received Values " &
                      String.Format("              product: {0}", product), True)

    _log.AddText("Calling GetLicenceSettings()", True)
    Dim settings As LicenceSettings = GetLicenceSettings(product)
    _log.AddText("Calling Save()", True)
    settings.Save()

    _log.AddLineBlank()

  End Sub

  ''' <summary>
  ''' Unlike the details-based checks, this asks the settings object. The settings exist after
  ''' either Load, even when no licence XML is present.
  ''' </summary>
  Public Function HasLicence(ByVal product As LicenceProducts) As Boolean

    Select Case product
      Case LicenceProducts.Psm
        Return _psmSettings.HasLicence()
      Case LicenceProducts.Mfa
        Return _mfaSettings.HasLicence
    End Select

    _log.AddText("Throwing exception: Unknown licence product is not supported by the Licence Manager.", True)
    Throw New ArgumentException("Unknown licence product is not supported by the Licence Manager.")

  End Function

  ''' <summary>
  ''' Shared dispatch used by most public methods. It returns Nothing if the product was never
  ''' loaded, and throws ArgumentException for any product other than Psm or Mfa.
  ''' </summary>
  Public Function GetLicenceSettings(ByVal product As LicenceProducts) As LicenceSettings

    Select Case product
      Case LicenceProducts.Psm
        Return _psmSettings
      Case LicenceProducts.Mfa
        Return _mfaSettings
    End Select

    _log.AddText("Throwing exception: Unknown licence product is not supported by the Licence Manager.", True)
    Throw New ArgumentException("Unknown licence product is not supported by the Licence Manager.")

  End Function

  ''' <summary>
  ''' Returns the raw nullable cache, so the caller can tell "never computed" (Nothing) apart from a
  ''' stored False.
  ''' </summary>
  Private Function GetIsValidLicence(ByVal product As LicenceProducts) As Boolean?

    Select Case product
      Case LicenceProducts.Psm
        Return _psmIsValidLicence
      Case LicenceProducts.Mfa
        Return _mfaIsValidLicence
    End Select

    _log.AddText("Throwing exception: Unknown licence product is not supported by the Licence Manager.", True)
    Throw New ArgumentException("Unknown licence product is not supported by the Licence Manager.")

  End Function

  ''' <summary>
  ''' In VB, Select Case does not fall through, but control would continue past End Select. The Exit
  ''' Sub lines keep the trailing throw for matched products from running.
  ''' </summary>
  Private Sub SetIsValidLicence(ByVal product As LicenceProducts, ByVal value As Boolean)

    Select Case product
      Case LicenceProducts.Psm
        _psmIsValidLicence = value
        Exit Sub

      Case LicenceProducts.Mfa
        _mfaIsValidLicence = value
        Exit Sub

    End Select

    _log.AddText("Throwing exception: Unknown licence product is not supported by the Licence Manager.", True)
    Throw New ArgumentException("Unknown licence product is not supported by the Licence Manager.")

  End Sub

  ''' <summary>
  ''' Nothing here means no licence has been loaded for the product. ValidateLicence turns that into
  ''' a "does not exist" result.
  ''' </summary>
  Public Function GetLicenceDetails(ByVal product As LicenceProducts) As LicenceDetails

    Select Case product
      Case LicenceProducts.Psm
        Return _psmDetails
      Case LicenceProducts.Mfa
        Return _mfaDetails
    End Select

    _log.AddText("Throwing exception: Unknown licence product is not supported by the Licence Manager.", True)
    Throw New ArgumentException("Unknown licence product is not supported by the Licence Manager.")

  End Function

  ''' <summary>
  ''' The usage tracker is created only by the globalSettings Load overload or by UpdateLicenceXml,
  ''' and RemoveLicence clears it.
  ''' </summary>
  Public Function GetLicenceUsage(ByVal product As LicenceProducts) As LicenceUsage

    Select Case product
      Case LicenceProducts.Psm
        Return _psmUsage
      Case LicenceProducts.Mfa
        Return _mfaUsage
    End Select

    _log.AddText("Throwing exception: Unknown licence product is not supported by the Licence Manager.", True)
    Throw New ArgumentException("Unknown licence product is not supported by the Licence Manager.")

  End Function

  ''' <summary>
  ''' Memoised front end to ValidateLicence. The first call per product runs the full validation,
  ''' with its event-log entries and alerts, and caches the Boolean. Later calls return the cached
  ''' value without logging events or sending alerts, until Load resets the cache or RemoveLicence
  ''' sets it to False.
  ''' </summary>
  Public Function LicenceValidated(ByVal product As LicenceProducts) As Boolean

    _log.AddHeader1("LicenceValidated")
    _log.AddText("Received Values " &
                 String.Format("              product: {0}", product), True)

    ' For an enum, Nothing compares equal to its zero value, so only the member with value zero is
    ' rejected here. Any other unsupported value is rejected by GetIsValidLicence.
    If product = Nothing Then
      _log.AddText("Throwing exception: Unknown licence product is not supported by the Licence Manager.", True)
      Throw New ArgumentException("Unknown licence product is not supported by the Licence Manager.")
    End If

    Dim isValidLicence As Boolean? = GetIsValidLicence(product)
    _log.AddText("isValidLicence HasValue: " & isValidLicence.HasValue, True)

    'If the isValidLicence has not yet been validated, go do it
    If isValidLicence.HasValue = False Then
      _log.AddText(String.Format("Calling ValidateLicence({0})", product), True)
      'This call also checks activation
      isValidLicence = ValidateLicence(product).Item1

      _log.AddText(String.Format("Calling SetIsValidLicence({0})", product), True)
      SetIsValidLicence(product, isValidLicence.Value)

    End If

    _log.AddText("Returning: " & isValidLicence.Value, True)
    _log.AddLineBlank()
    Return isValidLicence.Value

  End Function

  ''' <summary>
  ''' Clears and saves the stored XML and activation code, drops the details and usage, and caches
  ''' False so LicenceValidated reports invalid without revalidating. A later Load brings the flag
  ''' back to Nothing. Values other than the three listed match no branch and return without
  ''' changes.
  ''' </summary>
  Public Sub RemoveLicence(ByVal product As LicenceProducts)

    _log.AddHeader1("RemoveLicence")
    _log.AddText("Received Values " &
                 String.Format("              product: {0}", product), True)

    Select Case product
      Case LicenceProducts.Mfa
        ' The settings object is kept, only emptied, so GetLicenceSettings and HasLicence keep
        ' working after removal.
        _mfaSettings.LicenceXML = String.Empty
        _mfaSettings.ActivationCode = String.Empty
        _mfaSettings.Save()

        _mfaDetails = Nothing
        _mfaUsage = Nothing
        _mfaIsValidLicence = False

      Case LicenceProducts.Psm
        _psmSettings.LicenceXML = String.Empty
        _psmSettings.ActivationCode = String.Empty
        _psmSettings.Save()

        _psmDetails = Nothing
        _psmUsage = Nothing
        _psmIsValidLicence = False

      Case LicenceProducts.Unknown
        _log.AddText("Throwing exception: Unknown licence product is not supported by the Licence Manager.", True)
        Throw New ArgumentException("Unknown licence product is not supported by the Licence Manager.")

    End Select

    _log.AddLineBlank()

  End Sub

  'Function to Check for Licence peresence / validity / activation code validity / usage counts
  Public Function ValidateLicence(ByVal product As LicenceProducts) As Tuple(Of Boolean, String)

    ' Runs the checks in a fixed order, and the first failure returns (False, message). The order
    ' is: licence present, licence is for this product, not expired, usage reporting up to date,
    ' usage within limits, then activation unless SkipActivation is set. An upcoming expiry only
    ' warns. On success the message is String.Empty.
    _log.AddHeader1("ValidateLicence")
    _log.AddText("                     product: " & product.ToString, True)

    Dim licenceDetails As LicenceDetails = GetLicenceDetails(product)
    ' This must not be Nothing once details exist, because the usage check below dereferences it
    ' without a guard.
    Dim licenceUsage As LicenceUsage = GetLicenceUsage(product)
    Dim productName As String = GetProductName(product)

    'If no licence has been loaded, tell the user that there is no licence
    If licenceDetails Is Nothing Then
      _log.AddText(String.Format("Licence for {0} does not exist.", product), True)
      _log.AddLineBlank()
      ' This message uses the enum name (for example "Psm"). The other messages use the full
      ' product name.
      Return Tuple.Create(False, String.Format("Licence for {0} does not exist.", product))
    End If

    'Check the licence was updated from usage reporting correctly.
    _log.AddText($"LastUpdate: {licenceDetails.LastUpdate}", True)
    _log.AddText("LastUpdateGracePeriodDaysRemaining: " &
                 licenceDetails.LastUpdateGracePeriodDaysRemaining, True)

    ' Converts the product name inside the licence back to an enum. For example, an MFA licence
    ' installed in the PSM slot gives Mfa, which differs from Psm, so validation fails. Any
    ' unrecognised name becomes Unknown, which never matches Psm or Mfa.
    Dim productNameFromkey As LicenceProducts = GetLicenceProductFromName(licenceDetails.ProductName)
    If productNameFromkey <> product Then
      _log.AddText(String.Format("Installed licence is for a different product. Licence for {0} was found for {1}.", productName, productNameFromkey), True)
      EventLog.WriteEntry(EventLogs.FenrirexCore,
                              String.Format("Installed licence is for a different product. Licence for {0} was found for {1}.", productName, productNameFromkey),
                              EventLogEntryType.Warning,
                              2784)
      'Send an alert to say that the licence is for a different product
      _alertManager.SendLicenceAlert(String.Format("Installed licence is for a different product. Licence for {0} was found for {1}.", productName, productNameFromkey), EventLogEntryType.Warning)
      _log.AddLineBlank()
      Return Tuple.Create(False, String.Format("Licence for {0} was found for {1}.", productName, productNameFromkey))
    End If

    _log.AddText("HasExpired: " & licenceDetails.HasExpired, True)
    _log.AddText("InLicenceTtlWarningPeriod: " & licenceDetails.InLicenceTtlWarningPeriod, True)
    ' An expired licence fails here, before the reporting and activation checks, so those are
    ' never reached for it.
    If licenceDetails.HasExpired Then
      _log.AddText("Licence has expired.", True)
      EventLog.WriteEntry(EventLogs.FenrirexCore,
                          String.Format("The installed licence for {0} has expired.", licenceDetails.ProductName),
                          EventLogEntryType.Warning,
                          2777)
      'Send an alert to say that the licence has expired
      _alertManager.SendLicenceAlert(String.Format("The installed licence for {0} has expired.", licenceDetails.ProductName), EventLogEntryType.Warning)
      _log.AddLineBlank()
      Return Tuple.Create(False, String.Format("Licence for {0} has expired.", productName))

    ElseIf licenceDetails.InLicenceTtlWarningPeriod Then
      'Send an alert to say the licence will expire in X days
      EventLog.WriteEntry(EventLogs.FenrirexCore,
                          String.Format("The installed licence for {0} will expire in {1} days.", licenceDetails.ProductName, licenceDetails.LicenceTTLinDays),
                          EventLogEntryType.Warning,
                          2785)
      ' The warning does not change the outcome. Validation continues and can still succeed.
      _alertManager.SendLicenceAlert(String.Format("The installed licence for {0} will expire in {1} days.", licenceDetails.ProductName, licenceDetails.LicenceTTLinDays), EventLogEntryType.Warning)
    End If

    '************************************************************
    'Check for a usage reporting grace period breach
    '************************************************************
    _log.AddText("Checking LastUpdateGracePeriodExpired.", True)
    _log.AddText("LastUpdateGracePeriodExpired: " & licenceDetails.LastUpdateGracePeriodExpired, True)
    ' The licence details track when usage was last reported. Once that reporting grace period
    ' runs out, the licence is treated as invalid.
    If licenceDetails.LastUpdateGracePeriodExpired = True Then
      _log.AddText("The grace period for reporting usage information to Fabrikam for the " & productName & " licence has expired.", True)
      EventLog.WriteEntry(EventLogs.FenrirexCore,
                          String.Format("The grace period for reporting usage information to Fabrikam for the {0} licence has expired.", productName),
                          EventLogEntryType.Warning,
                          2778)
      'Send an alert that the grace period has been exceded
      _alertManager.SendLicenceAlert(String.Format("The grace period for reporting usage information to Fabrikam for the {0} licence has expired.", productName), EventLogEntryType.Warning)
      _log.AddLineBlank()
      Return Tuple.Create(False, String.Format("The grace period for reporting usage information to Fabrikam for the {0} licence has expired.", productName))

    End If

    '************************************************************
    'Check if the usage is greater than the licence count according to settings that might be from an old licence
    '************************************************************
    _log.AddText("UsedGraceExeeded: " & licenceUsage.UsedGraceExeeded, True)
    ' No event or alert is raised in this method for this failure. The returned message points to
    ' the event log instead.
    If licenceUsage.UsedGraceExeeded Then
      _log.AddText("Returning Tuple: False", True)
      _log.AddLineBlank()
      Return Tuple.Create(False, String.Format("Insufficient licences available for {0}. See the Application Event log for further information.", productName))

    End If

    '************************************************************
    'Check for Valid Activation Code
    '************************************************************
    'If the Service status should not be checked (because a custom process is running) then just return true.
    If SkipActivation = True Then
      _log.AddText("Skipping activation check.", True)
      _log.AddText("Returning Tuple: True", True)
      _log.AddLineBlank()
      Return Tuple.Create(True, String.Empty)

    Else
      _log.AddText("Checking activation status.", True)
      ' ActivationStatusValid raises its own events and alerts, so only the outcome is logged
      ' here.
      If ActivationStatusValid(product) = True Then
        _log.AddText("Returning Tuple: True", True)
        _log.AddLineBlank()
        Return Tuple.Create(True, String.Empty)
      Else
        _log.AddText("Returning Tuple: False", True)
        _log.AddLineBlank()
        Return Tuple.Create(False, String.Format("Licence activation check for {0} failed. See the Application Event log for further information.", productName))
      End If
    End If

  End Function

  ''' <summary>
  ''' Shared, so it needs no instance. It loads the RSA public key embedded as an assembly resource,
  ''' parses the signed XML, reads the first Signature element and checks it against that key. It
  ''' returns False when the signature does not match. A missing resource, a bad key or a missing
  ''' Signature element is wrapped in ApplicationException. Malformed input XML throws from LoadXml
  ''' without wrapping.
  ''' </summary>
  Public Shared Function VerifyXmlDigitalSignature(ByVal signedContainerXml As String) As Boolean

    Dim xmlPublicKey As String

    'Get the bytes from the public string resource
    Try
      Dim asm As Assembly = Assembly.GetExecutingAssembly()
      ' The resource name is the assembly's simple name followed by the key file name. If the
      ' resource is renamed, GetManifestResourceStream returns Nothing and the StreamReader
      ' constructor throws. That exception is wrapped below.
      Dim resourceName As String = String.Concat(asm.GetName().Name, ".LicencePublic.xml")
      Using stream As Stream = asm.GetManifestResourceStream(resourceName)
        Using sr As StreamReader = New StreamReader(stream)
          xmlPublicKey = sr.ReadToEnd()
        End Using
      End Using
    Catch ex As Exception
      Throw New ApplicationException("Error loading the public portion of the RSA key.", ex)
    End Try

    'Create a new SignedXml object and pass it to the XML document.
    Dim signedDocument As XmlDocument = New XmlDocument()
    ' With no resolver, loading the document does not fetch external resources referenced from the
    ' XML.
    signedDocument.XmlResolver = Nothing
    signedDocument.LoadXml(signedContainerXml)

    'Initialise the RSA Provider
    Using rsaProvider As RSACryptoServiceProvider = New RSACryptoServiceProvider()

      'Load the public key
      Try
        rsaProvider.FromXmlString(xmlPublicKey)

      Catch ex As Exception
        Throw New ApplicationException("Error initialising the rsa crypto service provider from the public key file.", ex)
      End Try

      'Verify the signature of the signed licence container
      Try
        'Load the Signature node into a signed xml object
        Dim signedXml As SignedXml = New SignedXml(signedDocument)
        ' Only the first element named Signature is used. If there is none, nodeList(0) is
        ' Nothing, and the failure shows up as the wrapped "verifying" error.
        Dim nodeList As XmlNodeList = signedDocument.GetElementsByTagName("Signature")
        signedXml.LoadXml(CType(nodeList(0), XmlElement))

        ' CheckSignature validates both the signature value and the digests of the references it
        ' covers, using the public key loaded above.
        Return signedXml.CheckSignature(rsaProvider)

      Catch ex As Exception
        Throw New ApplicationException("Error verifying the Activation Code.", ex)
      End Try

    End Using

  End Function

  ''' <summary>
  ''' Requests an activation code for the product and stores it in the in-memory settings, then
  ''' returns it. It does not call Save. For offline or expired licences the stored code becomes
  ''' String.Empty, which overwrites any earlier code.
  ''' </summary>
  Public Function ActivateProduct(ByVal product As LicenceProducts) As String

    _log.AddHeader1("ActivateProduct")
    _log.AddText("                     product: " & product.ToString, True)

    Select Case product

      Case LicenceProducts.Mfa
        _mfaSettings.ActivationCode = ActivateLicence(_mfaSettings)
        _log.AddText("Returning: " & _mfaSettings.ActivationCode, True)
        _log.AddLineBlank()
        Return _mfaSettings.ActivationCode

      Case LicenceProducts.Psm
        _psmSettings.ActivationCode = ActivateLicence(_psmSettings)
        _log.AddText("Returning: " & _psmSettings.ActivationCode, True)
        _log.AddLineBlank()
        Return _psmSettings.ActivationCode

    End Select

    _log.AddText("Throwing exception: Unknown licence product is not supported by the Licence Manager.", True)
    Throw New ArgumentException("Unknown licence product is not supported by the Licence Manager.")

  End Function

  ''' <summary>
  ''' Parses fresh details from the given settings instead of using the cached fields. It posts the
  ''' serialised Activation (licence key and directory id) and returns the "signature" value from a
  ''' 200 response. Every error path, including the ones thrown inside the try, ends in the catch.
  ''' There the product gets an error event and an alert, and an ApplicationException is thrown.
  ''' </summary>
  Private Function ActivateLicence(ByVal settings As LicenceSettings) As String

    _log.AddHeader1("ActivateLicence")
    _log.AddText("Received Values " &
                 String.Format("      settings exists: {0}", settings IsNot Nothing), True)

    Dim licenceDetails As New LicenceDetails(settings)

    _log.AddText("Offline: " & licenceDetails.Offline, True)
    ' Offline and expired licences return String.Empty without contacting the service. The caller
    ' stores that empty string as the activation code.
    If licenceDetails.Offline = True Then
      _log.AddText("Activation not required with an offline licence.", True)
      Return String.Empty
    End If

    _log.AddText("HasExpired: " & licenceDetails.HasExpired, True)
    If licenceDetails.HasExpired = True Then
      _log.AddText("Unable to activate an expired licence.", True)
      Return String.Empty
    End If

    Dim activation As Activation = New Activation(licenceDetails.LicenceKey, settings.DirectoryId)
    _log.AddText("RegistrationId: " & activation.RegistrationId, True)
    _log.AddText("DirectoryId: " & activation.DirectoryId, True)

    Dim url As String = String.Format("{0}/licence/activation", LICENCING_API_ENDPOINT)
    Dim json As String = JsonConvert.SerializeObject(activation)
    _log.AddText("URL: " & url, True)
    _log.AddText("JSON content: " & json, True)

    Dim client = HttpUtil.Create(True, True, True, False, _log).GetHttpClient(TimeSpan.FromSeconds(30))
    _log.AddText("Creating content", True)
    Using content As New StringContent(json, System.Text.Encoding.UTF8, "application/json")

      Try
        _log.AddText("Posting data", True)
        ' Result wraps failures in an AggregateException. This is why the catch below looks up to
        ' two inner exceptions deep for the most specific message.
        Using response As HttpResponseMessage = client.PostAsync(url, content).Result
          _log.AddText("StatusCode: " & response.StatusCode.ToString, True)

          If response.StatusCode = HttpStatusCode.OK Then
            Dim myContent = response.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
            Dim reader = New StreamReader(myContent)
            Dim responseContent = reader.ReadToEnd()
            _log.AddText("responseContent: " & responseContent, True)

            Dim parts As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(responseContent)
            ' If the response has no "signature" key, the dictionary lookup throws
            ' KeyNotFoundException. The catch below reports that as an activation failure.
            Dim signature = parts("signature").ToString

            EventLog.WriteEntry(EventLogs.FenrirexCore,
                                String.Format("The licence for {0} was successfully Activated.", settings.LicenceProduct.ToString.ToUpper()),
                                EventLogEntryType.Information,
                                1959)

            _log.AddText(String.Format("The licence for {0} was successfully Activated.", settings.LicenceProduct.ToString.ToUpper()), True)
            _log.AddText("Return: " & signature, True)
            _log.AddLineBlank()
            Return signature

          ElseIf response.StatusCode = HttpStatusCode.BadRequest Then
            _log.AddText(String.Format("The licence cannot be activated with this installation.{0}HTTP StatusCode: {1} {2}{3}{4}", vbCrLf, response.StatusCode, response.ReasonPhrase, vbCrLf, response), True)
            _log.AddLineBlank()
            ' HTTP 400 is reported to the user as the licence already being activated on another
            ' directory. Other non-200 codes get the generic message.
            Throw New ApplicationException(String.Format("The licence cannot be activated as it has already been activated on another directory.{0}Please contact support@fenrirex.example.", vbCrLf))

          Else
            _log.AddText(String.Format("Error activating licence.{0}HTTP StatusCode: {1} {2}{3}{4}", vbCrLf, response.StatusCode, response.ReasonPhrase, vbCrLf, response), True)
            _log.AddLineBlank()
            Throw New ApplicationException(String.Format("Error activating licence.{0}HTTP StatusCode: {1} {2}", vbCrLf, response.StatusCode, response.ReasonPhrase))

          End If
        End Using

      Catch ex As Exception
        _log.AddText("Error: " & ex.ToString, True)
        Dim errorMessage As String
        ' The message is taken from the deepest exception, looking at most two levels down. For
        ' example, a transport failure surfaced through Result is AggregateException, wrapping
        ' HttpRequestException, wrapping the socket error, so the socket error's text is used. An
        ' ApplicationException thrown above has no inner exception, so its own message is used.
        If ex.InnerException Is Nothing Then
          errorMessage = ex.Message
        ElseIf ex.InnerException.InnerException Is Nothing Then
          errorMessage = ex.InnerException.Message
        Else
          errorMessage = ex.InnerException.InnerException.Message
        End If

        ' The event log and the alert use the outer exception's message, which can differ from the
        ' deeper message rethrown below.
        EventLog.WriteEntry(EventLogs.FenrirexCore,
                            String.Format("The licence for {0} could not be activated. {1}", settings.LicenceProduct.ToString.ToUpper(), ex.Message),
                            EventLogEntryType.Error,
                            4008)

        'Send an alert to say that the activation failed
        _alertManager.SendLicenceAlert(String.Format("The licence for {0} could not be activated. {1}", settings.LicenceProduct.ToString.ToUpper(), ex.Message), EventLogEntryType.Error)

        'Throw the error
        Throw New ApplicationException(errorMessage)

      End Try

    End Using

  End Function

  ''' <summary>
  ''' Posts the quantity and registration id as JSON. It returns True only on HTTP 200. Every other
  ''' status, and every transport error, ends as an ApplicationException, so a False return never
  ''' happens.
  ''' </summary>
  Public Function SendUsage(ByVal quantity As Integer, ByVal registrationCode As String) As Boolean

    _log.AddHeader1("SendUsage")
    _log.AddText("Received Values " &
                      String.Format("             quantity: {0}", quantity), True)
    _log.AddText("                     registrationCode: " & registrationCode, True)

    'Update the Usage object and report it to the online service
    Dim usage As New Usage
    usage.RegistrationId = registrationCode
    _log.AddText("RegistrationId: " & usage.RegistrationId, True)
    usage.Quantity = quantity
    _log.AddText("Quantity: " & usage.Quantity, True)

    Dim url As String = String.Format("{0}/licence/usage", LICENCING_API_ENDPOINT)
    Dim json As String = JsonConvert.SerializeObject(usage)
    _log.AddText("URL: " & url, True)
    _log.AddText("JSON content: " & json, True)

    ' This client is created without the log object, unlike the other calls in this class.
    Dim client = HttpUtil.Create(True, True, True, False, Nothing).GetHttpClient(TimeSpan.FromSeconds(30))
    _log.AddText("Creating content", True)
    Using content As New StringContent(json, System.Text.Encoding.UTF8, "application/json")

      Try
        _log.AddText("Posting data", True)
        ' GetAwaiter().GetResult() rethrows the original exception rather than an
        ' AggregateException. The inner-exception walk below still picks the deepest of up to two
        ' levels.
        Using response As HttpResponseMessage = client.PostAsync(url, content).GetAwaiter().GetResult()
          _log.AddText("StatusCode: " & response.StatusCode.ToString, True)

          If response.StatusCode = HttpStatusCode.OK Then
            _log.AddText("Return: True", True)
            Return True

          Else
            _log.AddText(String.Format("Error sending licence usage information.{0}HTTP StatusCode: {1} {2}{3}{4}", vbCrLf, response.StatusCode, response.ReasonPhrase, vbCrLf, response), True)
            _log.AddLineBlank()
            Throw New ApplicationException(String.Format("Error sending licence usage information.{0}HTTP StatusCode: {1} {2}", vbCrLf, response.StatusCode, response.ReasonPhrase))

          End If
        End Using

      Catch ex As Exception
        _log.AddText("Error: " & ex.ToString, True)
        Dim errorMessage As String
        If ex.InnerException Is Nothing Then
          errorMessage = ex.Message
        ElseIf ex.InnerException.InnerException Is Nothing Then
          errorMessage = ex.InnerException.Message
        Else
          errorMessage = ex.InnerException.InnerException.Message
        End If
        Throw New ApplicationException(errorMessage)

      End Try

    End Using

  End Function

  ''' <summary>
  ''' Looks up an upgrade code for the given registration code. A 200 body is passed through
  ''' Common.ConvertFromXmlInnerText. Unlike the other downloads, a non-200 status returns
  ''' String.Empty instead of throwing, so callers must treat an empty result as "not available".
  ''' Transport errors still throw ApplicationException.
  ''' </summary>
  Public Function DownloadUpgradeLicenceCode(ByVal v3registrationCode As String) As String

    _log.AddHeader1("DownloadUpgradeLicenceCode")
    _log.AddText("Received Values " &
                 String.Format("   v3registrationCode: {0}", v3registrationCode), True)

    ' The code is inserted into the URL path exactly as given.
    Dim url = String.Format("{0}/licence/getupgrade/{1}", LICENCING_API_ENDPOINT, v3registrationCode)
    _log.AddText("URL: " & url, True)

    Dim client = HttpUtil.Create(True, True, True, False, _log).GetHttpClient(TimeSpan.FromSeconds(30))
    _log.AddText("Creating request", True)
    Using request As New HttpRequestMessage(HttpMethod.Get, url)

      _log.AddText("Adding Accept header: application/xml", True)
      ' The service is asked for XML, which matches the XML inner-text conversion applied to the
      ' body.
      request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/xml"))

      Try
        _log.AddText("Sending request", True)
        Using response As HttpResponseMessage = client.SendAsync(request).GetAwaiter().GetResult()
          _log.AddText("StatusCode: " & response.StatusCode.ToString, True)

          If response.StatusCode = HttpStatusCode.OK Then
            Dim codeString = Common.ConvertFromXmlInnerText(response.Content.ReadAsStringAsync.GetAwaiter().GetResult)
            _log.AddText("Return: " & codeString, True)
            _log.AddLineBlank()
            Return codeString

          Else
            _log.AddText(String.Format("Error getting registration code. {0} Http StatusCode: {1} {2} {3} {4}",
                                       vbCrLf, response.StatusCode, response.ReasonPhrase, vbCrLf, response), True)
            _log.AddLineBlank()
            Return String.Empty

          End If
        End Using

      Catch ex As Exception
        _log.AddText("Error: " & ex.ToString, True)
        Dim errorMessage As String
        If ex.InnerException Is Nothing Then
          errorMessage = ex.Message
        ElseIf ex.InnerException.InnerException Is Nothing Then
          errorMessage = ex.InnerException.Message
        Else
          errorMessage = ex.InnerException.InnerException.Message
        End If
        Throw New ApplicationException(errorMessage)

      End Try

    End Using

  End Function

  ''' <summary>
  ''' Posts the trial request details as JSON and returns the registration code from a 200 response.
  ''' Any other status, or a transport error, ends as an ApplicationException carrying the deepest
  ''' of up to two nested messages.
  ''' </summary>
  Public Function DownloadTrialLicenceCode(ByVal trial As TrialLicence) As String

    _log.AddHeader1("DownloadTrialLicenceCode")
    _log.AddText("Received Values " &
                      String.Format("         trial exists: {0}", trial IsNot Nothing), True)

    Dim url = "https://licencing.fenrirex.example/api/licence/trial/v4"
    Dim json = JsonConvert.SerializeObject(trial)
    _log.AddText("URL: " & url, True)
    _log.AddText("JSON content: " & json, True)

    _log.AddText("Calling GetHttpClient with 30 second timeout", True)
    Dim client = HttpUtil.Create(True, True, True, False, _log).GetHttpClient(TimeSpan.FromSeconds(30))
    _log.AddText("Creating content", True)
    Using content As New StringContent(json, System.Text.Encoding.UTF8, "application/json")

      Try
        _log.AddText("Posting data", True)
        Using response As HttpResponseMessage = client.PostAsync(url, content).GetAwaiter().GetResult()
          _log.AddText("StatusCode: " & response.StatusCode.ToString, True)

          If response.StatusCode = HttpStatusCode.OK Then
            Dim myContent = response.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
            Dim reader = New StreamReader(myContent)
            Dim responseContent = reader.ReadToEnd()
            _log.AddText("responseContent: " & responseContent, True)

            'The content is a trial licence registration code surrounded with quotes
            responseContent = responseContent.Trim(""""c)
            _log.AddText("Return: " & responseContent, True)
            _log.AddLineBlank()
            Return responseContent

          Else
            _log.AddText(String.Format("Error requesting trial licence.{0}HTTP StatusCode: {1} {2}{3}{4}", vbCrLf, response.StatusCode, response.ReasonPhrase, vbCrLf, response), True)
            _log.AddLineBlank()
            Throw New ApplicationException(String.Format("Error requesting trial licence.{0}HTTP StatusCode: {1} {2}", vbCrLf, response.StatusCode, response.ReasonPhrase))

          End If
        End Using

      Catch ex As Exception
        _log.AddText("Error: " & ex.ToString, True)
        Dim errorMessage As String
        If ex.InnerException Is Nothing Then
          errorMessage = ex.Message
        ElseIf ex.InnerException.InnerException Is Nothing Then
          errorMessage = ex.InnerException.Message
        Else
          errorMessage = ex.InnerException.InnerException.Message
        End If
        Throw New ApplicationException(errorMessage)

      End Try

    End Using

  End Function

  ''' <summary>
  ''' Downloads the current licence XML for the stored key and applies it through UpdateLicenceXml.
  ''' It returns True only when that call returns Psm or Mfa. Download and update failures are
  ''' logged and reported as False, not thrown. The product is dereferenced before the try, so a
  ''' product without loaded details throws.
  ''' </summary>
  Public Function UpdateLicenceFromCloud(ByVal product As LicenceProducts) As Boolean

    _log.AddHeader1("UpdateLicenceFromCloud")
    _log.AddText("Received Values " &
                 String.Format("              product: {0}", product), True)

    Dim result As Boolean = False

    'Look up the registration code used to lookup information in the cloud
    Dim details = GetLicenceDetails(product)

    ' Offline licences have no online record to refresh, so the result stays False.
    If details.Offline = True Then
      _log.AddText("Licence is offline so cannot update.", True)
    Else
      Try
        'Get the licence data that corresponds to the provided licence key

        _log.AddText("Calling DownloadLicenceXml(" & details.LicenceKey & ")", True)
        ' DownloadLicenceXml throws for 404 and other non-200 statuses. The catch below turns
        ' those into a False result.
        Dim newLicenceXml As String = DownloadLicenceXml(details.LicenceKey)

        'If some data has been loaded then update the licence
        If String.IsNullOrEmpty(newLicenceXml) Then
          _log.AddText("No licence content was found.", True)
        Else
          _log.AddText("Updating Manager with new downloaded licence content", True)

          ' UpdateLicenceXml stores the XML by the product named inside it, which may not be the
          ' product requested here. It throws when the new settings report no licence; that is
          ' also caught below.
          If UpdateLicenceXml(newLicenceXml) = LicenceProducts.Unknown Then
            _log.AddText("Unknown licence type found in the new downloaded licence content.", True)
          Else
            _log.AddText("Licence updated from the Cloud.", True)
            result = True
          End If

        End If

      Catch ex As Exception
        _log.AddText(String.Format("Unknown error downloading licence from the Cloud: {0}", ex.ToString), True)

      End Try
    End If

    _log.AddText(String.Format("Returning {0}", result), True)
    _log.AddLineBlank()
    Return result

  End Function

  ''' <summary>
  ''' Fetches the licence XML for a registration code and checks that it parses as LicenceDetails
  ''' before returning it. A 404 and other non-200 statuses throw distinct messages. Every failure,
  ''' including parse errors, leaves through the catch as an ApplicationException with the deepest
  ''' of up to two nested messages.
  ''' </summary>
  Public Function DownloadLicenceXml(ByVal registrationCode As String) As String

    _log.AddHeader1("DownloadLicenceXml")
    _log.AddText("Received Values " &
                 String.Format("     registrationCode: {0}", registrationCode), True)

    Dim url = String.Format("{0}/licence/{1}", LICENCING_API_ENDPOINT, registrationCode)
    _log.AddText("URL: " & url, True)

    _log.AddText("Calling GetHttpClient with 30 second timeout", True)
    Dim client = HttpUtil.Create(True, True, True, False, _log).GetHttpClient(TimeSpan.FromSeconds(30))
    _log.AddText("Creating request", True)
    Using request As New HttpRequestMessage(HttpMethod.Get, url)
      _log.AddText("Adding Accept headder: application/xml", True)
      request.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/xml"))

      Try
        _log.AddText("Sending request", True)
        Using response As HttpResponseMessage = client.SendAsync(request).GetAwaiter().GetResult()
          _log.AddText("StatusCode: " & response.StatusCode.ToString, True)

          If response.StatusCode = HttpStatusCode.OK Then
            Dim myContent = response.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
            Dim reader = New StreamReader(myContent)
            Dim downloadedXmlString = reader.ReadToEnd()

            'Load the downloaded xml into a temp info container object to check that the registration code is valid and that the Download is valid.
            Dim temp = New LicenceDetails(downloadedXmlString)
            _log.AddText("New online licence details loaded correctly.", True)

            _log.AddText("Return: " & downloadedXmlString, True)
            _log.AddLineBlank()
            Return downloadedXmlString

          ElseIf response.StatusCode = HttpStatusCode.NotFound Then
            _log.AddText(String.Format("An online licence could not be found using the supplied licence key: {0} {1}{2}{3}", response.StatusCode, response.ReasonPhrase, vbCrLf, response), True)
            _log.AddLineBlank()
            Throw New ApplicationException("An online licence could not be found using the supplied licence key.")

          Else
            _log.AddText(String.Format("Unable to download the licence. HTTP Status Code: {0} {1}{2}{3}", response.StatusCode, response.ReasonPhrase, vbCrLf, response), True)
            _log.AddLineBlank()
            Throw New ApplicationException(String.Format("Unable to download the licence. HTTP Status Code: {0} {1}", response.StatusCode, response.ReasonPhrase))

          End If
        End Using

      Catch ex As Exception
        _log.AddText("Error: " & ex.ToString, True)
        Dim errorMessage As String
        If ex.InnerException Is Nothing Then
          errorMessage = ex.Message
        ElseIf ex.InnerException.InnerException Is Nothing Then
          errorMessage = ex.InnerException.Message
        Else
          errorMessage = ex.InnerException.InnerException.Message
        End If
        Throw New ApplicationException(errorMessage)

      End Try

    End Using

  End Function

  ''' <summary>
  ''' Gives the display name for each product. These strings must match GetLicenceProductFromName
  ''' exactly, because ValidateLicence maps the licence's product name back through it and compares
  ''' the result with the requested product.
  ''' </summary>
  Public Shared Function GetProductName(ByVal licenceProduct As LicenceProducts) As String

    Select Case licenceProduct
      Case LicenceProducts.Psm
        Return "Password Security Management"
      Case LicenceProducts.Mfa
        Return "Multi-Factor Authentication"
      Case Else
        Return "Unknown"
    End Select

  End Function

  ''' <summary>
  ''' Inverse of GetProductName. Any string not listed, including a different case or spacing, maps
  ''' to Unknown, which makes ValidateLicence report a product mismatch.
  ''' </summary>
  Public Shared Function GetLicenceProductFromName(ByVal productName As String) As LicenceProducts

    Select Case productName
      Case "Password Security Management"
        Return LicenceProducts.Psm
      Case "Multi-Factor Authentication"
        Return LicenceProducts.Mfa
      Case Else
        Return LicenceProducts.Unknown
    End Select

  End Function

#End Region

#Region " MISC FUNCTIONS "

  ''' <summary>
  ''' Ensures the core event source exists, because every EventLog.WriteEntry in this class uses it.
  ''' It then attaches the shared log file once. Repeat calls do not replace an existing log. Any
  ''' failure is written to the event log and rethrown as ApplicationException wrapping the cause.
  ''' </summary>
  Private Sub InitialiseLog()

    Try
      If EventLog.SourceExists(EventLogs.FenrirexCore) = False Then
        ' Creating an event source needs administrative rights on Windows. A process without them
        ' fails here unless the source was registered earlier.
        EventLog.CreateEventSource(EventLogs.FenrirexCore, "Application")
      End If

      If _log Is Nothing Then
        ' The log comes from the shared singleton, so other components asking for the same name
        ' may receive and write to the same file.
        _log = Singleton.Instance.GetLogfile(LogfileName, False)
        _log.AddHeader1("Licence Manager Log")
        _log.AddText("   LoggingFolder    : " & _log.LogFilePath, True, "InitialiseLog")
        _log.AddLineBlank()
      End If

    Catch ex As Exception
      EventLog.WriteEntry(EventLogs.FenrirexCore,
                          "An unexpected error occurred initialising the log file." & vbNewLine &
                          ex.Message,
                          EventLogEntryType.Error,
                          3509)
      Throw New ApplicationException("An unexpected error occurred initialising the log file.", ex)

    End Try

  End Sub

#End Region

End Class
End Namespace
