/*
 * Implements a connectable Windows logon credential that signs a user in with a FIDO2 security
 * key, or with an emergency access code, and then hands the system a serialized username and
 * password. Connect reads the PIN or access code from the view's fields and blocks on ConnectAsync
 * or ConnectEmergencyAccessAsync. Each of those races a work task against a fifteen-second ticker
 * while polling the status callback for cancellation. AssertKey gets assertion options from a
 * named-pipe service, runs the assertion on the device, and uses the returned hmac secret to
 * decrypt the stored password into _securePassword. GetSerialization then acts on the fields those
 * steps set (_errorMessage and _requestedProviderMode): it reports an error, reloads the provider
 * in a password capture or reset mode, or serializes the credential.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Fenrirex.WDA.CredentialProvider.Interop;
using Fenrirex.WDA.Models;

namespace Fenrirex.WDA.FidoCredentialProvider
{
    public class LogonSecurityKeyCredential : CredentialProviderCredential, IConnectableCredentialProviderCredential
    {
        /// <summary>
        /// A non-empty value makes GetSerialization report this text with an error icon instead of
        /// returning a credential. Connect and the two async loops preset it, and it is cleared
        /// only when the work task reports success.
        /// </summary>
        string _errorMessage;

        /// <summary>
        /// Set by Connect only when the credential is not biometric-only; AssertKey sends it to the
        /// device as UTF-8 bytes.
        /// </summary>
        string _securePin;
        /// <summary>
        /// When null, GetUsername builds the name from the typed entry, and ValidateAccessCode
        /// chooses capture mode instead of reset mode.
        /// </summary>
        string _sid;
        /// <summary>
        /// Captured in SetStringValue whenever the txtUsername field changes; GetUsername uses it
        /// when no SID and full name are known.
        /// </summary>
        string _usernameEntry;
        private string _fullUserName;
        /// <summary>
        /// Set by AssertKey from the decrypted stored password. It becomes the empty string when no
        /// decryption succeeds, and GetSerialization serializes whatever it holds.
        /// </summary>
        private string _securePassword;

        /// <summary>
        /// Holds the enum's default value until AssertKey or ValidateAccessCode sets it. The two
        /// capture modes and the reset mode make GetSerialization reload the provider instead of
        /// serializing.
        /// </summary>
        private SecurityKeyProviderMode _requestedProviderMode;
        private DeviceInfo _deviceInfo;
        private DeviceOptionsMessage _deviceOptions;
        /// <summary>
        /// Chooses which path Connect takes: access-code validation instead of key assertion.
        /// </summary>
        private bool _isInEmergencyAccessCode;
        private string _secureAccessCode;

        /// <summary>
        /// Only stores its arguments; device and service work starts later, in Connect.
        /// </summary>
        public LogonSecurityKeyCredential(Views.CredentialView view, string sid, string fullUserName, DeviceInfo deviceInfo, DeviceOptionsMessage deviceOptions, bool isInEmergencyAccess, List<string> displayGroups) : base(view, sid, displayGroups)
        {
            Common.Log.AddHeader1(".ctor");

            _sid = sid;
            _fullUserName = fullUserName;

            _deviceInfo = deviceInfo;
            _deviceOptions = deviceOptions;

            _isInEmergencyAccessCode = isInEmergencyAccess;
        }

        /// <summary>
        /// True only when device info and options are both present, the device supports user
        /// verification and a biometric is enrolled. False means a PIN must be typed. It is
        /// re-evaluated on every read.
        /// </summary>
        public bool BiometricOnly
        {
            get
            {
                if (_deviceInfo == null || _deviceOptions == null) return false;

                return _deviceOptions.SupportsUserVerification() && _deviceOptions.HasBioEnrolled();
            }
        }

        public override int SetSelected(out int pbAutoLogon)
        {
            Common.Log.AddHeader1(nameof(SetSelected));
            // Auto-logon is requested only for biometric-only devices, since they need no typed
            // input before Connect runs; with a PIN the tile waits for the user to submit.
            pbAutoLogon = BiometricOnly ? 1 : 0;
            Common.Log.AddText($"Setting pbAutoLogon to {pbAutoLogon} because biometricOnly {BiometricOnly}");
            return HResult.S_OK;
        }

        public override int SetStringValue(uint dwFieldID, string psz)
        {
            Common.Log.AddHeader1("SetStringValue (LogonSecurityKeyCredential)");

            try
            {
                // Only the username field is captured here, and every value is still passed on to
                // the base class. A failure looking up the field index is logged and swallowed so
                // the base call still runs.
                if (View.GetFieldIndex("txtUsername") == dwFieldID) _usernameEntry = psz;
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception getting txtUsername. {ex}");
            }

            return base.SetStringValue(dwFieldID, psz);
        }

        /// <summary>
        /// Called when the logon attempt has completed. Allows the provider to display custom UI based on the result.
        /// </summary>
        public override int ReportResult(int ntsStatus, int ntsSubstatus, out string ppszOptionalStatusText,
            out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon)
        {
            Common.Log.AddHeader1("ReportResult");
            // The base call runs first so both out parameters are assigned; the values it sets are
            // returned unchanged.
            base.ReportResult(ntsStatus, ntsSubstatus, out ppszOptionalStatusText, out pcpsiOptionalStatusIcon);
            Common.Log.AddText($"Got ntsStatus: {ntsStatus} and ntsSubstatus {ntsSubstatus} .");

            // On a logon failure, such as a wrong stored password, the provider is switched to
            // password capture for the same SID and told to re-enumerate, so the user can type the
            // password.
            if (ntsStatus == STATUS_LOGON_FAILURE)
            {
                // Failed log on, re-query the provider, and request that the user is captured
                try
                {
                    Common.Log.AddText("Got logon failure status. Requesting credential reload to re-enter password.");
                    var provider = ((SecurityKeyProvider)View.Provider);
                    provider.Mode = SecurityKeyProviderMode.PasswordLogonCaptureMode;
                    provider.DefaultSid = _sid;
                    provider.AdviseCredentialsChanged();
                    Common.Log.AddText("Requested credential reload to re-enter password. Returning OK.");
                }
                catch (Exception ex)
                {
                    Common.Log.AddText($"Exception occurred requesting credential reload. {ex}");
                }
            }
            else if (ntsStatus == 0)
            {
                // An NTSTATUS of zero is success, so an information entry is written to the event
                // log.
                EventLog.WriteEntry("Fido Credential Provider",
                    "Successful logon using Security Key Credential.", System.Diagnostics.EventLogEntryType.Information, 5076);
            }

            return HResult.S_OK;
        }

        public override int GetSerialization(out _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE pcpgsr, out _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcs, out string ppszOptionalStatusText, out _CREDENTIAL_PROVIDER_STATUS_ICON pcpsiOptionalStatusIcon)
        {
            Common.Log.AddHeader1(nameof(GetSerialization));
            Common.Log.AddText($"hasFields: {HasFields()}, biometricOnly: {BiometricOnly}");

            // With neither biometrics nor fields, no credential can be built, so control falls
            // through to the CPGSR_NO_CREDENTIAL_NOT_FINISHED response returned with E_NOTIMPL.
            if (BiometricOnly || HasFields())
            {
                try
                {
                    // Errors left by Connect are checked first, so a failed touch, a non-numeric
                    // PIN or an invalid access code is shown to the user instead of a credential
                    // being serialized.
                    if (!string.IsNullOrEmpty(_errorMessage))
                    {
                        Common.Log.AddText("_errorMessage: " + _errorMessage);
                        pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED;
                        pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION { ulAuthenticationPackage = 1234 };
                        ppszOptionalStatusText = _errorMessage;
                        pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_ERROR;
                        return HResult.S_OK;
                    }

                    var provider = (SecurityKeyProvider)View.Provider;

                    // These modes mean the key or access code was accepted but no usable password
                    // exists. The provider is reloaded in that mode to collect one, and no
                    // credential is returned.
                    if (_requestedProviderMode == SecurityKeyProviderMode.PasswordLogonCaptureMode ||
                        _requestedProviderMode == SecurityKeyProviderMode.PasswordLogonCaptureOtherMode ||
                        _requestedProviderMode == SecurityKeyProviderMode.PasswordLogonResetMode)
                    {
                        Common.Log.AddText("No password or breached password, reload with different credential.");

                        pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED;
                        pcpcs =
                            new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION { ulAuthenticationPackage = 1234 };
                        // Reset mode is set only by a valid access code with a known SID, so only
                        // that case shows the breached-password text; the capture modes show the
                        // require-password text.
                        ppszOptionalStatusText = _requestedProviderMode == SecurityKeyProviderMode.PasswordLogonResetMode ? Resource.PasswordFoundInBreach : Resource.RequirePassword;
                        pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_NONE;

                        provider.Mode = _requestedProviderMode;
                        provider.DefaultSid = _sid;

                        // Without a SID the user typed a name on the tile, so that typed value is
                        // handed to the provider as OtherUsername.
                        if (String.IsNullOrEmpty(_sid))
                        {
                            Common.Log.AddText("Sid is not set. Copying username to provider.");
                            var fieldValues = GetFieldValues();
                            var usernameIndex = View.GetFieldIndex("txtUsername");
                            provider.OtherUsername = fieldValues[usernameIndex];
                            Common.Log.AddText($"Set provider.OtherUsername to {provider.OtherUsername}.");
                        }
                        provider.AdviseCredentialsChanged();
                        Common.Log.AddText("Finished setting credential reload. Returning OK.");

                        return HResult.S_OK;
                    }

                    // Reached only when no capture or reset mode was requested, that is, the key
                    // asserted and a stored password was found. If decryption threw,
                    // _securePassword is the empty string at this point.
                    Common.Log.AddText("Preparing to serialise credential...");
                    pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_RETURN_CREDENTIAL_FINISHED;
                    // Packs the full username and password with the provider's current usage
                    // scenario, the provider's COM GUID and the provider's flags.
                    pcpcs = SerializationHelper.SerializeCredentials(_fullUserName, _securePassword, provider.GetCurrentUsage(), Common.SecurityKeyProviderComGuid, provider.GetFlags());
                    ppszOptionalStatusText = string.Empty;
                    pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_SUCCESS;
                    Common.Log.AddText("Finished serialising Security Key Credential...");

                    return HResult.S_OK;
                }
                catch (Exception ex)
                {
                    // After logging, control leaves the catch and reaches the
                    // CPGSR_NO_CREDENTIAL_NOT_FINISHED response below.
                    Common.Log.AddText($"Exception message serialising credential: {ex}");
                }
            }

            // Default outcome: no credential, no status text, and E_NOTIMPL as the HRESULT.
            Common.Log.AddText("Returing CPGSR_NO_CREDENTIAL_NOT_FINISHED");
            pcpgsr = _CREDENTIAL_PROVIDER_GET_SERIALIZATION_RESPONSE.CPGSR_NO_CREDENTIAL_NOT_FINISHED;
            pcpcs = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION();
            ppszOptionalStatusText = string.Empty;
            pcpsiOptionalStatusIcon = _CREDENTIAL_PROVIDER_STATUS_ICON.CPSI_NONE;
            return HResult.E_NOTIMPL;
        }


        /// <summary>
        /// Called when the credential is chosen to initialize the connectable credential.
        /// </summary>
        public int Connect(IQueryContinueWithStatus pqcws)
        {
            Common.Log.AddHeader1(nameof(Connect));

            try
            {
                // The cast expects a SecurityKeyLogonView; any other view throws, and the outer
                // catch returns E_NOTIMPL.
                var siv = (Views.SecurityKeyLogonView)View;

                // Mirrors the guard in GetSerialization: when neither biometrics nor fields exist,
                // nothing is read and S_OK is returned.
                if (!BiometricOnly && !HasFields())
                {
                    Common.Log.AddText(
                        "No fields found when not using biometrics. Returning HRESULT.S_OK");
                    return HResult.S_OK;
                }

                Common.Log.AddText("Getting field values.");
                var fields = GetFieldValues();
                Common.Log.AddText($"Value of _isInEmergencyAccessCode is {_isInEmergencyAccessCode}");

                // The access-code path takes precedence over the key path, so neither the PIN nor
                // biometrics are used in emergency access.
                if (_isInEmergencyAccessCode)
                {
                    pqcws.SetStatusMessage(Resource.ValidatingAccessCode);

                    Common.Log.AddText("Getting Access Code");
                    var token = fields[siv.GetFieldIndex("txtEmergencyAccessCode")];

                    // Returning S_OK with _errorMessage set is how input errors reach the user:
                    // GetSerialization picks up the message next.
                    if (string.IsNullOrEmpty(token))
                    {
                        Common.Log.AddText("Access code must be entered.");
                        _errorMessage = Resource.InvalidAccessCode;
                        return HResult.S_OK;
                    }
                    
                    _secureAccessCode = token;

                    Common.Log.AddText("Calling ConnectEmergencyAccessAsync");
                    // GetAwaiter().GetResult() blocks this thread until the async loop finishes,
                    // and rethrows any exception unwrapped into the catch below.
                    return ConnectEmergencyAccessAsync(pqcws).GetAwaiter().GetResult();
                }

                pqcws.SetStatusMessage(Resource.TouchKeyConfirm);

                if (!BiometricOnly)
                {
                    Common.Log.AddText("Getting PIN");
                    var pin = fields[siv.GetFieldIndex("txtPin")];

                    // The PIN is checked with Common.IsNumeric before the device is contacted; a
                    // failing PIN sets the error message and skips the assertion.
                    if (!Common.IsNumeric(pin))
                    {
                        Common.Log.AddText("PIN value must be numeric.");
                        _errorMessage = Resource.PinNotNumeric;
                        return HResult.S_OK;
                    }
                    _securePin = pin;
                }

                Common.Log.AddText("Calling ConnectAsync");
                // Blocks until ConnectAsync finishes; its HRESULT is returned as is, while success
                // or failure is carried by _errorMessage.
                return ConnectAsync(pqcws).GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}");
                EventLog.WriteEntry("Fido Credential Provider",
                    "An error occurred connecting to the Security Key service.", System.Diagnostics.EventLogEntryType.Error, 7091);
                return HResult.E_NOTIMPL;
            }
        }

        /// <summary>
        /// Runs AssertKey on the thread pool alongside fifteen delays ending at 1 s, 2 s … 15 s.
        /// Each time a task finishes, the status text is refreshed and QueryContinue is polled.
        /// Example: if the key is touched at 3.4 s, the loop wakes at 1, 2 and 3 s, removes each
        /// delay, then wakes on the work task and ends. After the fifteenth delay only the work
        /// task remains, and the loop then waits on it alone.
        /// </summary>
        public async Task<int> ConnectAsync(IQueryContinueWithStatus pqcws)
        {
            Common.Log.AddHeader1(nameof(ConnectAsync));

            try
            {
                var tasks = new List<Task>();
                // The token goes to every delay, so the Cancel at the end stops the delays still
                // pending.
                var tokenSource = new CancellationTokenSource();

                var step = 1;
                var workTask = Task.Run(() => AssertKey(tokenSource.Token));
                tasks.Add(workTask);

                for (var iTimer = 1; iTimer <= 15; iTimer++)
                {
                    tasks.Add(Task.Delay(1000 * iTimer, tokenSource.Token));
                }

                // Preset so that every exit other than a true work result (user cancel, false
                // result) leaves a not-confirmed error for GetSerialization.
                _errorMessage = Resource.NotConfirmed;

                while (tasks.Count > 0)
                {
                    pqcws.SetStatusMessage(Resource.TouchKeyConfirm);

                    // WhenAny yields the completed task itself, which is then compared by
                    // reference against workTask.
                    var result = await Task.WhenAny(tasks.ToArray());
                    var statusResult = pqcws.QueryContinue();
                    Common.Log.AddText($"Got status: {statusResult}");

                    // Any status other than S_OK from QueryContinue means the user cancelled, so
                    // the loop stops with the error still set.
                    if (statusResult != HResult.S_OK)
                    {
                        Common.Log.AddText("Cancelling from status ....");
                        break;
                    }

                    if (result == workTask)
                    {
                        Common.Log.AddText("Got work task");

                        // Reading Result here does not block, because WhenAny has already reported
                        // workTask as complete.
                        if (!workTask.Result)
                        {
                            break;
                        }

                        _errorMessage = null;
                        break;
                    }

                    // The finished delay is removed; otherwise the next WhenAny would return it
                    // again at once and the loop would spin.
                    tasks.Remove(result);
                    step++;
                }

                // S_OK is returned whatever the outcome; success is signalled only by
                // _errorMessage being null.
                tokenSource.Cancel();
                return HResult.S_OK;
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}");
                EventLog.WriteEntry("Fido Credential Provider",
                    "An error occurred processing connection tasks.", System.Diagnostics.EventLogEntryType.Error, 7092);
                return HResult.E_NOTIMPL;
            }
        }

        /// <summary>
        /// Same loop as ConnectAsync, but around ValidateAccessCode. ValidateAccessCode is called
        /// directly and contains no await, so its body, including the service call, runs to
        /// completion on this thread before the delays exist. The first WhenAny therefore returns
        /// the finished work task.
        /// </summary>
        public async Task<int> ConnectEmergencyAccessAsync(IQueryContinueWithStatus pqcws)
        {
            Common.Log.AddHeader1(nameof(ConnectEmergencyAccessAsync));

            try
            {
                var tasks = new List<Task>();
                var tokenSource = new CancellationTokenSource();

                var step = 1;
                var workTask = ValidateAccessCode(tokenSource.Token);
                tasks.Add(workTask);

                for (var iTimer = 1; iTimer <= 15; iTimer++)
                {
                    tasks.Add(Task.Delay(1000 * iTimer, tokenSource.Token));
                }

                // Preset so that a cancel or a false result leaves the invalid-code message for
                // GetSerialization.
                _errorMessage = Resource.InvalidAccessCode;

                while (tasks.Count > 0)
                {
                    pqcws.SetStatusMessage(Resource.ValidatingAccessCode);

                    var result = await Task.WhenAny(tasks.ToArray());
                    var statusResult = pqcws.QueryContinue();
                    Common.Log.AddText($"Got status: {statusResult}");

                    if (statusResult != HResult.S_OK)
                    {
                        Common.Log.AddText("Cancelling from status ....");
                        break;
                    }

                    if (result == workTask)
                    {
                        Common.Log.AddText($"Got work task with result: {workTask.Result}");

                        if (!workTask.Result)
                        {
                            break;
                        }

                        _errorMessage = null;
                        break;
                    }

                    tasks.Remove(result);
                    step++;
                }

                tokenSource.Cancel();
                return HResult.S_OK;
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception: {ex}");
                EventLog.WriteEntry("Fido Credential Provider",
                    "An error occurred processing temporary access code connection tasks.", System.Diagnostics.EventLogEntryType.Error, 7093);
                return HResult.E_NOTIMPL;
            }
        }

        /// <summary>
        /// Called when the credential is chosen to disconnect from the connectable credential.
        /// </summary>
        public int Disconnect()
        {
            Common.Log.AddHeader1(nameof(Disconnect));
            // Nothing is held open between calls, so there is nothing to release.
            return HResult.S_OK;
        }

        /// <summary>
        /// Assert actually starts the scannning and operations that will allow us to logon via Logon Provider.
        /// </summary>
        private async Task<bool> AssertKey(CancellationToken token)
        {
            Common.Log.AddHeader1(nameof(AssertKey));

            try
            {
                var siv = (Views.SecurityKeyLogonView)View;
                var provider = (SecurityKeyProvider)View.Provider;
                var isMultiFactorAuthenticationSupported = provider.DeviceOptions;

                Common.Log.AddText("Start assert credential.");

                // The using declaration disposes the pipe client when the method returns, on every
                // path.
                using var fido2Service = Fenrirex.WDA.Common.GetFido2NamedPipeClient();

                var username = GetUsername();
                // The options supply the relying party and the credentials registered for this
                // username.
                var assertionOptions = fido2Service.Proxy.GetAssertionOptions(username);

                var creds = new List<AssertionCredential>();

                var credIdPubKeyMap = new Dictionary<string, string>();
                var relyingParty = assertionOptions.RelyingParty;
                Common.Log.AddText($"Set relying party id to: {relyingParty.Id}.");

                if (assertionOptions.ExistingCredentials != null)
                {
                    foreach (var existingCred in assertionOptions.ExistingCredentials)
                    {

                        // Credentials without a server salt keep the shared EmptySalt array. The
                        // later check uses it to decide whether a symmetric key and password can
                        // exist.
                        byte[] salt = Fenrirex.WDA.Common.EmptySalt;

                        if (existingCred.Salt == null)
                        {
                            Common.Log.AddText($"No hmac salt found for credential with Id {existingCred.CredentialId}.");
                        }
                        else
                        {
                            salt = existingCred.Salt;
                            Common.Log.AddText($"Added hmac salt to credential with Id {existingCred.CredentialId}.");
                        }

                        var credential = new AssertionCredential { CredentialId = existingCred.CredentialId, PublicKey = existingCred.PublicKey, Salt = salt };
                        creds.Add(credential);

                        // Keyed by public key so the credential that signed can be found from the
                        // result's public key. A duplicate public key makes Dictionary.Add throw,
                        // which the catch turns into false.
                        credIdPubKeyMap.Add(credential.PublicKey, credential.CredentialId);
                        Common.Log.AddText($"Added server credential with PublicKey {credential.PublicKey} and CredentialId {credential.CredentialId}.");
                    }
                }

                // Targets the device path found at construction and requests ES256 for the relying
                // party from the options.
                var assertion = new DoAssertionMessage(_deviceInfo.Path)
                {
                    AlgorithmType = FidoCose.ES256,
                    FidoCredentialRp = relyingParty
                };

                Common.Log.AddText($"Parameters are -> Biometric only: {BiometricOnly}, RequireUserVerification: {_deviceOptions.SupportsUserVerification()}");

                if (_deviceOptions.SupportsUserVerification())
                {
                    assertion.RequireUserVerification = true;
                }

                // The hmac extension is always requested, so a valid result can carry a secret
                // derived from the credential's salt.
                assertion.UseHmacExtension = true;

                Common.Log.AddText($"Adding {creds.Count} credentials to the device assertion.");
                foreach (var cred in creds)
                {
                    assertion.AddCredential(cred);
                }

                // Exactly one of these two branches runs: a PIN is sent for non-biometric devices,
                // and user presence is required for biometric-only devices.
                if (!BiometricOnly)
                {
                    assertion.Pin = Encoding.UTF8.GetBytes(_securePin);
                }

                if (BiometricOnly)
                {
                    assertion.RequireUserPresence = true;
                }

                Common.Log.AddText($"Final Assertion: {assertion}");

                Common.Log.AddText("Awaiting assertion for 15 seconds.");

                // A synchronous call through the pipe; the fifteen-second limit mentioned in the
                // log comes from the caller's delay loop.
                var result = fido2Service.Proxy.DoAssertion(username, assertion);
                Common.Log.AddText($"Got DoAssertionResultMessage result: {result}");

                if (result != null && result.Valid)
                {
                    // The indexer throws if the returned public key was not among the options; the
                    // catch then returns false.
                    var symmetricKeyCredentialId = credIdPubKeyMap[result.AssertionDetail.PublicKey];
                    var symmetricKeyCredential = creds.First(c => c.CredentialId == symmetricKeyCredentialId);

                    Common.Log.AddText($"Got verified credential with Id: {symmetricKeyCredentialId}");

                    // byte[] compares by reference, so only credentials that were given the shared
                    // EmptySalt instance take the no-key branch.
                    if (symmetricKeyCredential.Salt != Fenrirex.WDA.Common.EmptySalt)
                    {
                        // The hmac secret is kept only in protected form on the provider, and the
                        // plaintext array is zeroed right after.
                        provider.ProtectedSymmetricKey = SecureBytes.Protect(result.HmacSecret.ToArray());
                        Array.Clear(result.HmacSecret, 0, result.HmacSecret.Length);
                        provider.SymmetricKeyCredentialId = symmetricKeyCredentialId;

                        Common.Log.AddText($"Decrypting password associated with credential id: {symmetricKeyCredentialId}.");
                        // Reset first so that a missing or undecryptable password leaves an empty
                        // string rather than a value from an earlier attempt.
                        _securePassword = "";
                        var securedPassword = result.EncryptedPassword;
                        if (!string.IsNullOrEmpty(securedPassword))
                        {
                            byte[] cipherMessageBytes = null;
                            byte[] ivBytes = null;

                            // Splits the stored payload into ciphertext and IV for the decryption
                            // below.
                            SymmetricCrypto.GetPayload(securedPassword, ref cipherMessageBytes, ref ivBytes);

                            byte[] decryptedMessageBytes = null;
                            byte[] unprotectedSymmetricKey = null;

                            try
                            {
                                Common.Log.AddText("Got encrypted password, attempting to decrypt using symmetric key.");
                                // The key is unprotected only for this decryption. Both plaintext
                                // buffers are zeroed in finally, whether decryption succeeds or
                                // throws.
                                unprotectedSymmetricKey = SecureBytes.Unprotect(provider.ProtectedSymmetricKey);
                                decryptedMessageBytes = SymmetricCrypto.DecryptWithKey(cipherMessageBytes, ivBytes, nonSecretPayload: null, key: unprotectedSymmetricKey);
                                _securePassword = Encoding.UTF8.GetString(decryptedMessageBytes);
                            }
                            catch (Exception ex)
                            {
                                Common.Log.AddText($"Exception decrypting password. {ex}");
                            }
                            finally
                            {
                                if (decryptedMessageBytes != null)
                                {
                                    Array.Clear(decryptedMessageBytes, 0, decryptedMessageBytes.Length);
                                }
                                if (unprotectedSymmetricKey != null)
                                {
                                    Array.Clear(unprotectedSymmetricKey, 0, unprotectedSymmetricKey.Length);
                                }
                            }
                        }
                        else
                        {
                            Common.Log.AddText("Password not found. Requesting PasswordLogonCapture mode.");
                            // A verified key with no stored password leads GetSerialization to
                            // reload in capture mode so one can be entered.
                            _requestedProviderMode = SecurityKeyProviderMode.PasswordLogonCaptureMode;
                        }
                    }
                    else
                    {
                        Common.Log.AddText("No hmac salt provided. Requesting PasswordLogonCapture mode with no symmetric key.");
                        // Without a salt there is no hmac secret to use, so any earlier protected
                        // key is dropped and password capture is requested.
                        provider.ProtectedSymmetricKey = null;
                        _requestedProviderMode = SecurityKeyProviderMode.PasswordLogonCaptureMode;
                    }

                    Common.Log.AddText($"Returning valid: {result.Valid}");
                    // True even when a capture mode was requested; GetSerialization, not this
                    // method, decides between reload and serialization.
                    return result.Valid;
                }

                Common.Log.AddText("Null or invalid assertion message returned. Returning false.");
                return false;
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Error Asserting key: {ex}");
                EventLog.WriteEntry("Fido Credential Provider",
                    "Error asserting key during logon. " + ex.Message, System.Diagnostics.EventLogEntryType.Error, 7094);
                return false;
            }
        }

        /// <summary>
        /// Asks the pipe service whether the access code is valid for the username. A valid code
        /// requests a password mode with no symmetric key; an invalid code or an exception gives
        /// false.
        /// </summary>
        private async Task<bool> ValidateAccessCode(CancellationToken token)
        {
            Common.Log.AddHeader1(nameof(ValidateAccessCode));

            try
            {
                var siv = (Views.SecurityKeyLogonView)View;
                var provider = (SecurityKeyProvider)View.Provider;
                var username = GetUsername();

                using var fido2Service = Fenrirex.WDA.Common.GetFido2NamedPipeClient();

                Common.Log.AddText("Awaiting validation for 15 seconds.");
                var result = fido2Service.Proxy.ValidateAccessCode(username, _secureAccessCode);
                Common.Log.AddText($"Got DoAssertionResultMessage result: {result}");

                if (result)
                {
                    provider.ProtectedSymmetricKey = null;
                    // A known SID means an existing account, so reset mode is requested; otherwise
                    // plain capture mode.
                    _requestedProviderMode = _sid != null ? SecurityKeyProviderMode.PasswordLogonResetMode : SecurityKeyProviderMode.PasswordLogonCaptureMode;
                    Common.Log.AddText($"Access code is valid. Requesting {_requestedProviderMode} mode with no symmetric key and returning true.");

                    return true;
                }

                Common.Log.AddText("Invalid access code. Returning false.");
                _errorMessage = Resource.InvalidAccessCode;
                return false;
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Error in {nameof(ValidateAccessCode)}: {ex}");
                EventLog.WriteEntry("Fido Credential Provider",
                    "Error validating temporary access code. " + ex.Message, System.Diagnostics.EventLogEntryType.Error, 7095);
                return false;
            }
        }

        private string GetUsername()
        {
            Common.Log.AddHeader2(nameof(GetUsername));

            // Both values are needed; a SID without a full name still falls back to the typed
            // entry.
            if (_sid != null && _fullUserName != null)
            {
                Common.Log.AddText($"Using full username: {_fullUserName} and sid: {_sid}");
                return _fullUserName;
            }

            var usernameEntry = _usernameEntry ?? "";
            var splits1 = usernameEntry.Split('\\');
            var splits2 = usernameEntry.Split('@');

            if (splits1.Length < 2 && splits2.Length < 2)
            {
                // Get local domain (computer name) only.
                var domain = Environment.UserDomainName.ToUpper();

                // An empty entry stays empty rather than becoming a bare domain prefix.
                if (!string.IsNullOrEmpty(domain) && !string.IsNullOrEmpty(_usernameEntry))
                {
                    usernameEntry = domain + "\\" + _usernameEntry;
                }
            }

            Common.Log.AddText($"Returning username: {usernameEntry}");
            return usernameEntry;
        }
    }
}
