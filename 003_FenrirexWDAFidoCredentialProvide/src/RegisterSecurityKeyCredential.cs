namespace Fenrirex.WDA.FidoCredentialProvider;

using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Interop;

using Fenrirex.WDA.CredentialProvider.Forms;
using Fenrirex.WDA.CredentialProvider.Interop;
using Fenrirex.WDA.FidoCredentialProvider.Views;
using Fenrirex.WDA.Models;

using ServiceWire.NamedPipes;

using EventLog = Fenrirex.EventLog;
using SecurityKey = Fenrirex.SecurityKey;
using WinForms = System.Windows.Forms;

/// <summary>
/// A credential for a FIDO2 Security key to be registered with the MyID Server for logon.
/// </summary>
public class RegisterSecurityKeyCredential : CredentialProviderCredential, IConnectableCredentialProviderCredential
{
    #region Private attributes

    /// <summary>
    /// E.g. "Username: " text message
    /// </summary>
    private string? _errorMessage;

    /// <summary>
    /// Is the error a form validation error?
    /// </summary>
    private bool _isValidationError;

    /// <summary>
    /// Security Key PIN (current PIN if one exists, otherwise nothing for Set PIN result)
    /// </summary>
    private string? _pin;

    /// <summary>
    /// Security Key New PIN (not used if one exists, otherwise used for Set PIN Result)
    /// </summary>
    private string? _newPin;

    /// <summary>
    /// The Security Identifier (SID) of the account
    /// </summary>
    private readonly string? _sid;

    /// <summary>
    /// The full username of the account
    /// </summary>
    private string? _fullUserName;

    /// <summary>
    /// The trimmed username (e.g. no domain)
    /// </summary>
    public string? _accountName;

    /// <summary>
    /// Whether to remove the registration or register the credential
    /// </summary>
    private bool _remove;

    /// <summary>
    /// The device info for the connected Security Key
    /// </summary>
    private DeviceInfo? _deviceInfo;

    /// <summary>
    /// Determines whether the device has a pin and if the pin is locked
    /// </summary>
    private DeviceOptionsMessage? _deviceOptions;

    #endregion

    #region Constructor

    /// <summary>
    /// Constructor for Fenrirex.WDA.FidoCredentialProvider.Models.RegisterSecurityKeyCredential that is
    /// used on the provider with an internal connector and on the credential to hold the field values.
    /// </summary>
    /// <param name="view">The view, including the provider and internal connector.</param>    
    /// <param name="sid">The SID (Security Identifier) of the account to log on.</param>
    /// <param name="fullUserName">The full username of the account to log on with (may be different to sid)</param>
    /// <param name="deviceInfo">Information about the connected Security Key</param>
    /// <param name="deviceOptions">Device options determines whether the device has a pin and if the pin is locked</param>
    /// <param name="displayGroup">Required for unknown SID mappings.</param>
    /// <param name="remove">Whether to remove the registration or register the credential</param>
    public RegisterSecurityKeyCredential(CredentialView view, string sid, string fullUserName, DeviceInfo deviceInfo, DeviceOptionsMessage deviceOptions, string? displayGroup, bool remove)
        : base(view, sid, displayGroup)
    {
        // The SID, account name and device state are captured once here. Later calls read these
        // fields instead of going back to the provider.
        Common.Log.AddHeader1(".ctor");

        _sid = sid;
        _fullUserName = fullUserName;
        // The account name comes from the SID, not from fullUserName. It is the name later sent to
        // the service when the credential is made.
        _accountName = Fenrirex.WDA.Common.GetNameFromSid(sid);
        _remove = remove;
        _deviceInfo = deviceInfo;
        _deviceOptions = deviceOptions;
    }
    #endregion

    #region Properties

    /// <summary>
    /// True only when the key supports user verification and already has a fingerprint enrolled. In
    /// that case the PIN fields are skipped and no PIN is sent when making the credential.
    /// </summary>
    public bool BiometricOnly => _deviceInfo is not null && _deviceOptions is not null && _deviceOptions.SupportsUserVerification() && _deviceOptions.HasBioEnrolled();
    
    #endregion

    #region IConnectableCredentialProviderCredential
    
    /// <summary>
    /// Called to set the "tile" highlighted
    /// </summary>
    /// <param name="pbAutoLogon">If the credential provider wants the user to be automatically logged in when the credential is selected, it may set this value to TRUE to indicate that the automatic logon should occur.</param>
    /// <returns>S_OK</returns>
    public override int SetSelected(out int pbAutoLogon)
    {
        Common.Log.AddHeader1("SetSelected");
        // A biometric-only key asks LogonUI to proceed automatically when the tile is selected, so
        // the user only has to touch the key.
        pbAutoLogon = BiometricOnly ? 1 : 0;
        return 0;
    }
    
    public override int CommandLinkClicked(uint dwFieldID)
    {
        Common.Log.AddText($"Command Link clicked for dwFieldID: {dwFieldID}", true, "CommandLinkClicked");

        try
        {
            // _deviceInfo and _deviceOptions are dereferenced without checks. A null throws and is
            // caught below, which ends the call without switching mode.
            Common.Log.AddText($"Checking bio enrollment support for device with aaguid: {_deviceInfo!.AaGuid})", true, "CommandLinkClicked");
            bool supportsBioEnrollment = Fenrirex.SecurityKey.SupportsBioEnrollment(_deviceInfo!.AaGuid);
            Common.Log.AddText($"Device supports bio enrollment: {supportsBioEnrollment}, is enrolled: {_deviceOptions!.HasBioEnrolled()}", true, "CommandLinkClicked");

            if (supportsBioEnrollment && !_deviceOptions!.HasBioEnrolled())
            {
                Common.Log.AddText("Getting parent handle", true, "CommandLinkClicked");
                // The LogonUI window handle is needed so the WPF dialog can be owned by it and
                // stay on top of it.
                nint parentHandle = GetWindowHandle();

                Common.Log.AddText("Showing form owned by parent", true, "CommandLinkClicked");
                try
                {
                    SecurityKeyDialog dialog = new(_accountName);
                    new WindowInteropHelper(dialog).Owner = parentHandle;
                    // Disabling the owner makes the dialog behave modally towards LogonUI. The
                    // finally block re-enables it even if ShowDialog throws.
                    PInvoke.EnableWindow(parentHandle, false);
                    dialog.ShowDialog();
                }
                finally
                {
                    PInvoke.EnableWindow(parentHandle, true);
                }

                // After the enrollment dialog, the fallback mode switch below is skipped.
                return 0;
            }
        }
        catch (Exception exception)
        {
            Common.Log.AddText($"Exception checking bio enrollment: {exception}", true, "CommandLinkClicked");
            // An exception also returns before the fallback, so the tile stays in its current
            // mode.
            return 0;
        }

        // switch to fallback mode of setting up security key, as this device does not support biometric enrollment
        SecurityKeyProvider provider = ((SecurityKeyProvider)View!.Provider);

        // Mode and DefaultSid must be set before AdviseCredentialsChanged so that the
        // re-enumerated credentials are built in register mode for this SID.
        provider.Mode = SecurityKeyProviderMode.SecurityKeyRegisterMode;
        provider.DefaultSid = _sid;
        provider!.AdviseCredentialsChanged();

        return 0;
    }

    /// <summary>
    /// Called when the user hits OK after setting up the WDA 2FA Security Key.
    /// </summary>
    /// <param name="pcpgsr">Out parameter which is the credential provider logon response (e.g. success).</param>
    /// <param name="pcpcs">Which credential type will be sent back in serialisation (not needed as we return false for success)</param>
    /// <param name="ppszOptionalStatusText">The message that shows to the right of the image.</param>
    /// <param name="pcpsiOptionalStatusIcon">Icon to show with the status text (we don't use this).</param>
    /// <returns>S_OK</returns>
    public override int GetSerialization(out _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE pcpgsr, out _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcs, out string ppszOptionalStatusText, out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon)
    {
        Common.Log.AddHeader1("GetSerialization");

        // The cast assumes this credential is only ever created by SecurityKeyProvider.
        SecurityKeyProvider provider = ((SecurityKeyProvider)View!.Provider);

        // For Security Key registration we always return NotComplete, so that it doesn't continue, even if a message is displayed
        if (!(BiometricOnly && provider.Mode == SecurityKeyProviderMode.PasswordChangeMode) && (BiometricOnly || HasFields()))
        {
            // E.g. Display error message
            if (!string.IsNullOrEmpty(_errorMessage))
            {
                // A failure from the service ends the attempt (FINISHED). A validation error, set
                // just below, instead keeps the tile open so the user can correct the PINs.
                pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_FINISHED; // NotComplete

                if (_isValidationError)
                {
                    pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED; // NotComplete
                }

                // 1234 is only a placeholder package id. No credential is serialized on this path,
                // so LogonUI never uses it.
                pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION { ulAuthenticationPackage = 1234 }; // Not required for "NotComplete"
                ppszOptionalStatusText = _errorMessage;
                pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_ERROR;
            }
            else
            {
                pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_FINISHED; // NotComplete
                pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION { ulAuthenticationPackage = 1234 }; // Not required for "NotComplete"
                // With no error recorded, success is reported as a status message. Logon itself
                // still does not continue.
                ppszOptionalStatusText = _remove ? Resource.KeyRemoveSuccess : Resource.KeySetupSuccess;
                pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;
            }

            return 0; // S_OK
        }
        else
        {
            Common.Log.AddText("Returing CPGSR_NO_CREDENTIAL_NOT_FINISHED + E_NOTIMPL", true, "GetSerialization");
            // Reached for the initial biometric tile in password change mode, or for a tile that
            // is not biometric-only with nothing entered (Connect returned early). E_NOTIMPL with
            // NOT_FINISHED makes LogonUI neither log on nor show a message.
            pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED; // NotComplete + message
            pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION();
            ppszOptionalStatusText = string.Empty;
            pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_NONE;
            return HResult.E_NOTIMPL;
        }
    }

    /// <summary>
    /// Called by LogonUI to give the credential provider a chance to do something before updating controls within a tile.
    /// </summary>
    /// <param name="pqcws">An interface that may be used to update the state of the logon user interface.</param>
    /// <returns>S_OK</returns>
    public int Connect(IQueryContinueWithStatus pqcws)
    {
        Common.Log.AddHeader1(string.Empty);

        try
        {
            // Register credential UI
            SecurityKeyRegisterView registerView = (SecurityKeyRegisterView)View!;

            // The prompt is shown before any validation, because the service call further down
            // waits for a touch on the key.
            pqcws.SetStatusMessage(Resource.TouchKeyConfirm);

            SecurityKeyProvider provider = ((SecurityKeyProvider)View!.Provider);

            // If the security key is biometric only and the provider is still in password change mode, there is nothing to register yet.
            var isInitialBiometric = BiometricOnly && provider.Mode == SecurityKeyProviderMode.PasswordChangeMode;
 
            Common.Log.AddText($"Checking whether to continue connect isInitialBiometric: {isInitialBiometric}, HasFields: {HasFields()}", true, "Connect");

            // Nothing is submitted for the first biometric tile, or for a PIN tile that has no
            // fields. Connect returns early and leaves _errorMessage as it was.
            if (isInitialBiometric || (!BiometricOnly && !HasFields()))
            {
                return 0; // S_OK
            }

            // This is cleared on every real attempt so an earlier validation failure does not
            // change how GetSerialization reports a service failure.
            _isValidationError = false;

            if (!BiometricOnly && _deviceOptions!.HasPin())
            {
                Common.Log.AddText("Not Biometric only and has PIN - get the entered PIN", true, "Connect");
                var pin = GetFieldValue(registerView.GetFieldIndex("txtPin"));

                // The existing PIN is only checked for being numeric here. Whether it is correct
                // is decided by the key during MakeDeviceCredential.
                if (!Common.IsNumeric(pin))
                {
                    Common.Log.AddText("PIN entered must be numeric.", true, "Connect");
                    _errorMessage = Resource.PinNotNumeric;
                    _isValidationError = true;
                    return 0;
                }

                // Holding the current PIN and clearing _newPin tells RegisterKey to skip setting a
                // PIN.
                _pin = pin;
                _newPin = null;
            }
            else if (!BiometricOnly)
            {
                Common.Log.AddText("New PIN", true, "Connect");
                string? newPin = GetFieldValue(registerView.GetFieldIndex("txtNewPin"));
                string? confirmPin = GetFieldValue(registerView.GetFieldIndex("txtConfirmPin"));

                Common.Log.AddText("Checking new PIN and confirm PIN.", true, "Connect");

                // Both PIN fields are checked before they are compared, so a null or non-numeric
                // value gets the numeric message rather than the mismatch message.
                if (newPin is null || !Common.IsNumeric(newPin) || confirmPin is null || !Common.IsNumeric(confirmPin))
                {
                    Common.Log.AddText("PIN values must be numeric.", true, "Connect");
                    _errorMessage = Resource.NewPinNotNumeric;
                    _isValidationError = true;
                    return 0;
                }

                if (newPin != confirmPin)
                {
                    Common.Log.AddText("PIN values must match.", true, "Connect");
                    _errorMessage = Resource.NewPinNoMatch;
                    _isValidationError = true;
                    return 0;
                }

                // A key without a PIN gets _newPin, which RegisterKey sets on the key before using
                // it as the PIN.
                _pin = null;
                _newPin = newPin;
            }

            // The async work is run synchronously because LogonUI expects Connect to have finished
            // when it returns.
            return ConnectAsync(pqcws).GetAwaiter().GetResult(); // S_OK
        }
        catch (Exception ex)
        {
            Common.Log.AddText($"Exception: {ex}", true, "Connect");

            EventLog.WriteEntry("Fido Credential Provider", "An error occurred connecting to the Security Key service.", System.Diagnostics.EventLogEntryType.Error, 7098);
            return 0; // S_OK
        }
    }

    public async Task<int> ConnectAsync(IQueryContinueWithStatus pqcws)
    {
        Common.Log.AddHeader1("ConnectAsync");

        List<Task> tasks = new();
        System.Threading.CancellationTokenSource tokenSource = new();

        int step = 1;

        // The failure message is set up front. Every exit except a successful work task leaves it
        // set: a cancel, a false result, or the 15 s polling window running out.
        _errorMessage = _remove ? Resource.NotRemoved : Resource.NotRegistered;

        // create task to do the key register work
        var workTask = _remove ? RemoveKey(tokenSource) : Task.Run(() => RegisterKey(tokenSource));
        tasks.Add(workTask);

        // create tasks for delayed poll status updates
        for (int i = 1; i <= 15; i++)
        {
            // Fifteen delays of 1 s to 15 s wake the loop about once per second. Each wake polls
            // QueryContinue so a cancel in LogonUI is noticed while the key waits for a touch.
            tasks.Add(Task.Delay(1000 * i, tokenSource.Token));
        }

        while (tasks.Count > 0)
        {
            pqcws.SetStatusMessage(Resource.TouchKeyConfirm);

            var task = await Task.WhenAny(tasks.ToArray());

            // A non-zero result from QueryContinue means LogonUI asked to stop. The loop exits
            // without waiting for the work task.
            int status = pqcws.QueryContinue();

            Common.Log.AddText($"Got status: {status}", true, "ConnectAsync");

            // Check for a poll status update callback, e.g. this to cancel the connection
            if (status != 0)
            {
                Common.Log.AddText($"Cancelling from status ....", true, "ConnectAsync");
                // cancel
                break;
            }
            // Check for return of a work task, either success or failure
            else if (task == workTask)
            {
                // On failure, the message from the service call (for example CouldNotSetPin) or
                // the default message set above is kept.
                if (!workTask.Result)
                {
                    break;
                }

                _errorMessage = null;
                break;
            }
            // Check for a poll status update delay task
            else
            {
                // Removing each finished delay means every pass awaits only delays that are still
                // pending.
                tasks.Remove(task);

                step++;

                // if there is only one task left, it is the work task
                if (tasks.Count == 1)
                {
                    // After the 15th delay only the work task is left. Cancelling here and looping
                    // again waits on the work task alone.
                    tokenSource.Cancel();
                }
            }
        }

        // This cancels any delays still pending when the loop exits early, so they do not keep
        // running after return.
        if (!tokenSource.IsCancellationRequested)
        {
            tokenSource.Cancel();
        }

        // S_OK is returned whatever the outcome. The result reaches LogonUI only through
        // _errorMessage in GetSerialization.
        return 0; // S_OK
    }

    /// <summary>
    /// Called by LogonUI to notify the credential provider that it's about to destroy credentials.
    /// </summary>
    /// <returns>S_OK</returns>
    public int Disconnect()
    {
        Common.Log.AddHeader1("Disconnect");
        return 0; // S_OK
    }
    #endregion

    #region Methods

    /// <summary>
    /// Registers the security key with MyID Server using the WDA Service
    /// </summary>
    /// <param name="tokenSource">The cancellation token for the task</param>
    /// <returns>Whether the key was registered</returns>
    public async Task<bool> RegisterKey(CancellationTokenSource tokenSource)
    {
        Common.Log.AddHeader1("RegisterKey");

        try
        {
            // These reads only enforce the cast, and touch the provider's device values. The
            // device state actually used comes from the fields set in the constructor.
            _ = (SecurityKeyRegisterView)View!;
            SecurityKeyProvider provider = (SecurityKeyProvider)View!.Provider;

            _ = provider.DeviceInfo;
            _ = provider.DeviceOptions;

            // connect to WDA Service to set up PIN
            using (var npClient = Fenrirex.WDA.Common.GetFido2NamedPipeClient())
            {
                // A key with no PIN must have one set before a credential can be made. The new PIN
                // then becomes the PIN used below.
                if (!_deviceOptions!.HasPin())
                {
                    Common.Log.AddText("Setting new pin ...", true, "RegisterKey");
                    var setPin = new SetPinMessage(_deviceInfo!.Path)
                    {
                        OldPin = null,
                        NewPin = _newPin
                    };

                    SetPinResultMessage setPinResult = npClient.Proxy.SetPin(setPin);
                    Common.Log.AddText($"Got set pin result: {setPinResult}", true, "RegisterKey");
                    // A failed set stops registration and stores its own message, which replaces
                    // the generic NotRegistered.
                    if (!setPinResult.Result)
                    {
                        _errorMessage = Resource.CouldNotSetPin;
                        return false;
                    }

                    // set pin success
                    _pin = _newPin;
                    _newPin = null;
                }

                // connect to WDA Service to register the credential
                Common.Log.AddText("Start creating credential.", true, "RegisterKey");

                var makeCredential = new MakeDeviceCredentialMessage(_deviceInfo!.Path);
                
                if (!BiometricOnly)
                {
                    // The PIN goes to the service as UTF-8 bytes. For a key with a PIN, _pin was
                    // set by Connect, or it was set just above after a successful SetPin.
                    makeCredential.Pin = Encoding.UTF8.GetBytes(_pin!);
                }
                
                // Set the Fenrirex Windows service request language to FidoCose enum relating to WebAuthn and FIDO specs: 
                // https://www.w3.org/TR/webauthn-3/#sctn-alg-identifier
                // https://www.iana.org/assignments/cose/cose.xhtml#algorithms

                // A -7 identifier corresponds to Elliptic Curve Digital Identity Algorithm with SHA-256 / ES256. The signature calculations are described in Section 4 of [RFC8152]. 
                // This algorithm is required for interoperability unless it is known that the relying party's user population will not include any authenticators lacking support.
                // P-256 curve

                makeCredential.AlgorithmType = FidoCose.ES256;

                // User verification is requested only when the key reports support for it.
                if (_deviceOptions.SupportsUserVerification())
                {
                    makeCredential.VerifyUser = true;
                }

                // Enable the hmac-secret or create if not exists (CTAP 2.0+ only)
                makeCredential.UseHmacExtension = true;

                // The service receives the device options captured when the tile was built, not a
                // fresh read from the key.
                MakeDeviceCredentialResultMessage result = npClient.Proxy.MakeDeviceCredential(_accountName!, makeCredential, _deviceOptions);

                Common.Log.AddText($"Got make credential result: {result}", true, "RegisterKey");

                // The service answers null where it could not make or store the credential.
                if (result == null)
                {
                    return false;
                }

                EventLog.WriteEntry("Fido Credential Provider", "A credential for " + _deviceInfo.ProductString + " was successfully registered", System.Diagnostics.EventLogEntryType.Information, 5077);

                return true;
            }
        }
        catch (Exception ex)
        {
            Common.Log.AddText($"Error Registering key: {ex}", true, "RegisterKey");
            EventLog.WriteEntry("Fido Credential Provider", "Error occurred registering security key. " + ex.Message, System.Diagnostics.EventLogEntryType.Error, 7099);

            return false;
        }
    }

    /// <summary>
    /// Removes an existing security key with MyID Server using the WDA Service and controller
    /// </summary>
    /// <param name="tokenSource">The cancellation token for the task</param>
    /// <returns>Whether the security key credential was removed</returns>
    public async Task<bool> RemoveKey(CancellationTokenSource tokenSource)
    {
        // The token can cancel this delay. A cancellation surfaces as an exception from the task
        // rather than a false result.
        await Task.Delay(1, tokenSource.Token);

        return true;
    }

    #endregion
}
