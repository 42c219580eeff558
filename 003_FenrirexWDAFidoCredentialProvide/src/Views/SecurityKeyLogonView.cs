/*
 * Handles submission from the security-key logon tile, both for desktop logon and for CredUI. Both
 * paths read the key bytes stored on the provider. They take the PIN from the temporary access
 * code field when the view has one and from the password field otherwise, and they need a username
 * before the service is contacted. Logon sends a credentials message over the named pipe and
 * completes with a boolean outcome. CredUI sends a form through Common.SendCredUIRequest and
 * completes with a CommandResult that carries either the service's data or an error entry, and
 * both prepare methods only write log lines.
 */
using Fenrirex.WDA.CredentialProvider.Forms.Models;
using Fenrirex.WDA.CredentialProvider.Interop;
using Fenrirex.WDA.FidoCredentialProvider.Views.Fields;
using Microsoft.Win32;
using ServiceWire.NamedPipes;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;

namespace Fenrirex.WDA.FidoCredentialProvider.Views
{
    /// <summary>
    /// This is the logon tile displayed on the desktop.
    /// </summary>
    public partial class SecurityKeyLogonView : CredentialView
    {
        /// <summary>
        /// forcePasswordOnly comes from the provider as the inverse of the temporary access code
        /// policy.
        /// </summary>
        public SecurityKeyLogonView(SecurityKeyProvider provider, List<string> sids, List<string> usernames, bool forcePasswordOnly) : base(provider, sids, usernames)
        {
            Type = SecurityKeyLogonViewType.Logon;
            ForcePasswordOnly = forcePasswordOnly;
        }

        /// <summary>
        /// Only writes log lines and changes no state, for any scenario.
        /// </summary>
        public override void PrepareLogon(_CREDENTIAL_PROVIDER_USAGE_SCENARIO scenario)
        {
            Common.Log.AddHeader2("PrepareLogon");
            Common.Log.AddText($"Called with scenario: {scenario}", true, "PrepareLogon");
            if (scenario == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_LOGON || scenario == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_UNLOCK_WORKSTATION || scenario == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI)
            {
                Common.Log.AddText("Logon, unlock or credui scenario. Getting symmetric key.", true, "PrepareLogon");
            }
        }

        /// <summary>
        /// Stops with a failure at the first missing input, in this order: key, access code or PIN
        /// field, username. It then asks the service to verify and completes with its boolean
        /// result, and any exception becomes a generic failure.
        /// </summary>
        public override void Logon()
        {
            Common.Log.AddHeader2("Logon");

            try
            {
                OnLog(LogLevel.Debug, "Logon");

                // A null key ends the attempt before any field is read; an array zeroed by
                // UnAdvise is not null and passes this check.
                if (SecurityKeyProvider.ProtectedSymmetricKey == null)
                {
                    Common.Log.AddText("ProtectedSymmetricKey is null. Raise error.", true, "Logon");
                    OnLog(LogLevel.Debug, "Symmetric key is null.");
                    OnComplete(false, "An exception occurred logging on (Symmetric key not found). Please try using windows username / password to logon and call administrator.");
                    return;
                }

                Common.Log.AddText("Creating PinCredential.", true, "Logon");
                var usernameField = GetField<TextboxField>(CredentialFieldRegister.Username);
                var passwordField = GetField<PasswordField>(CredentialFieldRegister.Password);
                var tacField = GetField<TextboxField>(CredentialFieldRegister.PinCredential);

                PinCredential pinCredential = new PinCredential();

                // The access code field takes precedence when the view has one and must be
                // non-empty, while the password field value is used as the PIN without an
                // emptiness check.
                if (tacField != null)
                {
                    if (null == tacField.Value || tacField.Value == "")
                    {
                        OnComplete(false, "Temporary access code is required.");
                        return;
                    }

                    pinCredential = new PinCredential()
                    {
                        DeviceType = DeviceType.Fido,
                        PIN = tacField.Value,
                    };
                }
                else if (passwordField != null)
                {
                    pinCredential = new PinCredential()
                    {
                        DeviceType = DeviceType.Fido,
                        PIN = passwordField.Value,
                    };
                }
                else
                {
                    OnComplete(false, "Unable to determine key method.");
                    return;
                }

                Common.Log.AddText($"Created PinCredential with device type {pinCredential.DeviceType}.", true, "Logon");
                byte[] bytes = SecurityKeyProvider.ProtectedSymmetricKey;
                Common.Log.AddText($"bytes length: {bytes.Length}", true, "Logon");
                // This string only feeds the length log line; the same conversion is repeated for
                // the value actually sent.
                string xml = Common.BytesToXml<string>(bytes);
                Common.Log.AddText($"symmetric xml length: {xml?.Length}", true, "Logon");

                string symmetricKey = Common.BytesToXml<string>(bytes);
                Common.Log.AddText($"symmetric key length: {symmetricKey?.Length}", true, "Logon");

                // The username is checked only after the key has been converted, so an empty
                // username is reported after the earlier checks have passed.
                if (null == usernameField.Value || usernameField.Value == "")
                {
                    OnComplete(false, "Username is required.");
                    return;
                }

                OnLog(LogLevel.Debug, "Verifying security key.");
                Common.Log.AddText("Opening npclient for logon .....", true, "Logon");
                using (NpClient<IWindowsServiceFido2Channel> client = Common.GetFido2NamedPipeClient())
                {
                    Common.Log.AddText("Verifying symmetric key . ", true, "Logon");
                    // Carries provider type, username, credential id, key string and PIN;
                    // SetUseTac marks the message when the PIN came from an access code field.
                    var data = new Fenrirex.WDA.Models.CredentialsMessage(Fenrirex.WDA.FidoCredentialProvider.Models.ProviderType.SecurityKey, usernameField.Value, SecurityKeyProvider.SymmetricKeyCredentialId, symmetricKey, pinCredential, Fenrirex.WDA.FidoCredentialProvider.Models.ActionType.Logon);
                    if (null != tacField)
                    {
                        data.SetUseTac();
                    }

                    SKLogonResult response = client.Proxy.VerifyWithSymmetricKey(data);
                    Common.Log.AddText($"Result: {response.Result}", true, "Logon");

                    // Only a true result completes successfully; anything else reports a PIN
                    // failure message to the user.
                    if (response.Result)
                    {
                        OnComplete(true);


                        Common.Log.AddText($"As Authentication succeeded no action is required to make the operation successful: symmetric key correct", true, "Logon");
                    }
                    else
                    {
                        OnComplete(false, "An exception occurred logging on (check PIN). Please try again or use windows default password.");
                        return;
                    }
                }
            }
            catch (Exception e)
            {
                Common.Log.AddText(String.Format("Exception during sk logon logon. {0}", e), true, "Logon");
                OnComplete(false, "An exception occurred logging on. Please try again or use windows default password.");
            }
        }

        /// <summary>
        /// Only writes log lines; CredUI reads the key straight from the provider when the tile is
        /// submitted.
        /// </summary>
        public override void PrepareCredUI()
        {
            Common.Log.AddHeader2("PrepareCredUI");
            Common.Log.AddText("Getting symmetric key.", true, "PrepareCredUI");
        }

        /// <summary>
        /// Uses the same input checks as Logon, adds a check for the credential id, and reports
        /// every outcome as a CommandResult whose Data holds an "error" entry on failure.
        /// </summary>
        public override void CredUI()
        {
            Common.Log.AddHeader2("CredUI");

            try
            {
                OnLog(LogLevel.Debug, "Logon");

                if (SecurityKeyProvider.ProtectedSymmetricKey == null || SecurityKeyProvider.SymmetricKeyCredentialId == null)
                {
                    Common.Log.AddText("SymmetricKey Credential ID or ProtectedSymmetricKey are null.", true, "CredUI");
                    OnLog(LogLevel.Debug, "Symmetric key is null.");
                    OnComplete(new CommandResult() { Data = new Dictionary<string, object>() { { "error", "An exception occurred logging on. Please try again or use windows default password." } } });
                    return;
                }

                Common.Log.AddText("Creating PinCredential.", true, "Logon");
                var usernameField = GetField<TextboxField>(CredentialFieldRegister.Username);
                var passwordField = GetField<PasswordField>(CredentialFieldRegister.Password);
                var tacField = GetField<TextboxField>(CredentialFieldRegister.PinCredential);

                PinCredential pinCredential = new PinCredential();

                if (tacField != null)
                {
                    if (null == tacField.Value || tacField.Value == "")
                    {
                        OnComplete(new CommandResult() { Data = new Dictionary<string, object>() { { "error", "Temporary access code is required." } } });
                        return;
                    }

                    pinCredential = new PinCredential()
                    {
                        DeviceType = DeviceType.Fido,
                        PIN = tacField.Value,
                    };
                }
                else if (passwordField != null)
                {
                    pinCredential = new PinCredential()
                    {
                        DeviceType = DeviceType.Fido,
                        PIN = passwordField.Value,
                    };
                }
                else
                {
                    OnComplete(new CommandResult() { Data = new Dictionary<string, object>() { { "error", "Unable to determine keymethod." } } });
                    return;
                }

                Common.Log.AddText("Getting symmetric key.", true, "Logon");
                byte[] bytes = SecurityKeyProvider.ProtectedSymmetricKey;
                Common.Log.AddText($"bytes length: {bytes.Length}", true, "Logon");
                string xml = Common.BytesToXml<string>(bytes);
                Common.Log.AddText($"symmetric xml length: {xml?.Length}", true, "Logon");

                string symmetricKey = Common.BytesToXml<string>(bytes);
                Common.Log.AddText($"symmetric key length: {symmetricKey?.Length}", true, "Logon");

                if (null == usernameField.Value || usernameField.Value == "")
                {
                    OnComplete(new CommandResult() { Data = new Dictionary<string, object>() { { "error", "Username is required." } } });
                    return;
                }

                string credId = SecurityKeyProvider.SymmetricKeyCredentialId;

                OnLog(LogLevel.Debug, "Verifying security key.");
                Common.Log.AddText("Opening npclient for logon .....", true, "Logon");
                // The pipe client is opened for the length of the request and disposed afterwards,
                // while the request itself goes through Common.SendCredUIRequest.
                using (Common.GetFido2NamedPipeClient())
                {
                    Common.Log.AddText("Verifying symmetric key . ", true, "Logon");
                    SksLogonFormData data = new SksLogonFormData();
                    data.UsernameField = usernameField.Value;
                    data.CredentialId = credId;
                    data.Password = symmetricKey;
                    // usePin is false while a PIN credential is still attached, and the key string
                    // travels in the Password member.
                    data.usePin = false;
                    data.pinCredential = pinCredential;

                    RegistryKey pKey = Registry.Fido.GetKey();
                    if (data.UsernameField == null || data.UsernameField == "")
                    {
                        data.UsernameField = pKey.GetValue("username", "").ToString();
                    }

                    var response = Common.SendCredUIRequest(ServiceReference.SECURITYKEY_LOGON, null, DeviceType.Fido, data);

                    Common.Log.AddText($"Result: {response.Result}.", true, "Logon");

                    // Three outcomes: success forwards the service's data with SUCCESS, a failure
                    // with data forwards that data with the default result code, and a failure
                    // without data gets a generic error.
                    if (response.Result)
                    {

                        OnComplete(new CommandResult() { Data=response.Data, Result= CommandResultCode.SUCCESS });


                        Common.Log.AddText($"As Authentication succeeded no action is required to make the operation successful: symmetric key correct", true, "Logon");
                    }
                    else if(response.Data.Any() ) { 
                        OnComplete(new CommandResult() { Data = response.Data });
                        return;
                    }
                    else
                    { 
                        OnComplete(new CommandResult() { Data = new Dictionary<string, object>() { { "error", "An exception occurred logging on. Please try again or use windows default password." } } });
                        return;
                    }
                }
            }
            catch (Exception e)
            {
                // Every exception, including one from the service request, ends with the same
                // generic error entry.
                Common.Log.AddText(String.Format("Exception during sk credui logon. {0}", e), true, "CredUI");
                OnComplete(new CommandResult() { Data = new Dictionary<string, object>() { { "error", "An exception occurred logging on. Please try again or use windows default password." } } });
            }
        }
    }
}
