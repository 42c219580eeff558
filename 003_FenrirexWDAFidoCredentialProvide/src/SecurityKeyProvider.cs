/*
 * Implements a COM credential provider and provider filter that offers FIDO2 security-key tiles
 * for logon, unlock and password change, and asks a separate Windows service over a named pipe for
 * most decisions. The constructor loads policy and makes sure that service is started.
 * SetUsageScenario then asks the service which usages are allowed, Initialize picks a mode and
 * subscribes to key arrival and removal events, and GetCredentialView refreshes the list of
 * inserted keys before choosing which view to build. DeviceInfo and DeviceOptions are rebuilt
 * together by SetDeviceInfoOptions and read by the key lookup helpers, so those helpers depend on
 * a prior refresh. Filter separately hides other providers named by policy, and UnAdvise zeroes
 * the protected symmetric key that the views read.
 */
using Fenrirex.WDA.CredentialProvider.Interop;
using Fenrirex.WDA.FidoCredentialProvider.Views;
using ServiceWire.NamedPipes;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using Windows.Win32;
using Yubico.YubiKey;

namespace Fenrirex.WDA.FidoCredentialProvider
{
    /// <summary>
    /// Registered for COM with a fixed CLSID and no generated class interface, so callers reach it
    /// only through the credential provider and filter interfaces it implements.
    /// </summary>
    [ComVisible(true)]
    [Guid("00005c42-0000-0000-a080-00005a0a0000")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("Fido2Desktop.CredentialProvider.SecurityKeyProvider")]
    public class SecurityKeyProvider : CredentialProvider, ICredentialProviderFilter
    {
        /// <summary>
        /// HRESULT E_NOTIMPL; the unchecked cast lets a value with its high bit set fit into a
        /// signed int, giving a negative number.
        /// </summary>
        private const int E_NOTIMPL = unchecked((int)0x80004001);

        /// <summary>
        /// Set in Initialize (LogonMode for CPUS_LOGON, PasswordChangeMode otherwise) and switched
        /// to SecurityKeyRegisterMode when a key arrives during password change; GetCredentialView
        /// reads it to pick the view and its remove or reset flag.
        /// </summary>
        public SecurityKeyProviderMode Mode;
        /// <summary>
        /// Passed to PasswordCaptureView in the password capture modes; nothing in this class
        /// assigns it.
        /// </summary>
        public string DefaultSid;
        public string OtherUsername;
        /// <summary>
        /// Key bytes read by the logon view; UnAdvise overwrites them with zeros in place but
        /// leaves the reference non-null.
        /// </summary>
        public byte[] ProtectedSymmetricKey;
        /// <summary>
        /// Credential id sent to the service together with the key; the CredUI path refuses to
        /// continue while it is null.
        /// </summary>
        public string SymmetricKeyCredentialId;

        /// <summary>
        /// Each group of setup steps has its own catch, so a failure in singleton setup, policy
        /// loading or the service start does not stop the steps after it.
        /// </summary>
        public SecurityKeyProvider() : base()
        {
            try
            {
                Fenrirex.Core.Singleton.Initialise(new Fenrirex.Core.ProcessSettings(Fenrirex.Core.ProcessType.FidoCredentialProvider));
                Common.InitialiseLog();
            }
            catch
            {
            }

            Common.Log.AddText("Fenrirex Fido2 Security key provider created.", true, System.Reflection.MethodBase.GetCurrentMethod().Name);

            // CreateEventSource needs administrative rights; once the source exists, later
            // constructions skip this block, and the WriteEntry calls in this class rely on the
            // source being present.
            if (!EventLog.SourceExists("Fido Credential Provider"))
            {
                // If we do not register software for our EventLog source.
                EventLog.CreateEventSource("Fido Credential Provider", "Application");
                EventLog.WriteEntry("Fido Credential Provider", "Event source created successfully.", EventLogEntryType.Information, 5078);
            }

            try
            {
                Common.Log.AddText("Load Policy ....", true, System.Reflection.MethodBase.GetCurrentMethod().Name);
                // Policy is assigned before Load, so if Load throws the property keeps the
                // object's constructor defaults instead of staying null.
                Policy = new Policy();

                Policy.Load();
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception loading policy. {ex}", true, System.Reflection.MethodBase.GetCurrentMethod().Name);
            }

            // Make sure the windows service for Fenrirex is running, because it is now responsible for checking Yubikey interaction.
            try
            {
                Common.Log.AddText("Check if windows service is running ....", true, System.Reflection.MethodBase.GetCurrentMethod().Name);
                // Blocks the constructor on the async start, which includes a fixed one-second
                // wait when the service had to be started.
                StartWindowsService("FenrirexWDA").GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception checking windows service. {ex}", true, System.Reflection.MethodBase.GetCurrentMethod().Name);
            }
        }

        #region Properties

        public Policy Policy { get; private set; }
        /// <summary>
        /// Inserted FIDO2 keys, Windows Hello devices excluded, in the order the service reported
        /// them; null until SetDeviceInfoOptions first runs.
        /// </summary>
        public List<Fenrirex.WDA.Models.DeviceInfo> DeviceInfo { get; private set; }
        /// <summary>
        /// FIDO2 options keyed by device path, filled in the same loop as DeviceInfo, so each
        /// listed device's path has an entry.
        /// </summary>
        public Dictionary<string, Fenrirex.WDA.Models.DeviceOptionsMessage> DeviceOptions { get; private set; }
        /// <summary>
        /// Written by SetUsageScenario from the service reply; when that method returns success
        /// after the query, Mfa or Psm is set.
        /// </summary>
        public FidoUsageFlags UsageFlags { get; private set; }

        /// <summary>
        /// Shared listener instance; Initialize attaches the arrival and removal handlers to it.
        /// </summary>
        private YubiKeyDeviceListener _listener;

        #endregion

        #region Base class methods

        /// <summary>
        /// Accepts logon, unlock and password change; every other scenario, CredUI included, falls
        /// through to false.
        /// </summary>
        protected override bool IsSupported(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, CredentialFlag flags)
        {
            Common.Log.AddText($"cpus: {cpus}; dwFlags: {flags}", true, nameof(IsSupported));

            return cpus switch
            {
                _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_LOGON => true,
                _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_UNLOCK_WORKSTATION => true,
                _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CHANGE_PASSWORD => true,
                _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_INVALID => false,
                _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_PLAP => false,
                _ => false,
            };
        }

        /// <summary>
        /// Failures are written both to the private log and to the Application event log under
        /// event id 7100.
        /// </summary>
        protected override void Initialize(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, CredentialFlag flags)
        {
            Common.Log.AddText($"cpus: {cpus}; dwFlags: {flags}", true, nameof(Initialize));

            try
            {
                // Every scenario other than CPUS_LOGON, unlock included, starts in
                // PasswordChangeMode.
                Mode = SecurityKeyProviderMode.PasswordChangeMode;
                if (cpus == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_LOGON)
                {
                    Mode = SecurityKeyProviderMode.LogonMode;
                }

                _listener = YubiKeyDeviceListener.Instance;
                _listener.Arrived += DeviceArrived;
                _listener.Removed += DeviceRemoved;

                Common.Log.AddText("Yubikey device listener enabled.", true, nameof(Initialize));
            }
            catch (Exception e)
            {
                Common.Log.AddText($"Exception initializing security key credential provider. {e}", true, nameof(Initialize));
                EventLog.WriteEntry("Fido Credential Provider", $"An exception occurred initialising the security key credential provider.{Environment.NewLine}{e}", EventLogEntryType.Error, 7100);
            }
        }

        /// <summary>
        /// Runs the base handling first and queries the service only if that succeeded; a base
        /// failure code is returned unchanged.
        /// </summary>
        public override int SetUsageScenario(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, uint dwFlags)
        {
            Common.Log.AddHeader1("SetUsageScenario (SecuritykeyProvider)");
            int hr = base.SetUsageScenario(cpus, dwFlags);
            Common.Log.AddText($"Got result {hr} from base.SetUsageScenario", true, nameof(SetUsageScenario));

            // NO_ERROR is zero, the same value as S_OK, so this tests for base success.
            if (hr == (int)Windows.Win32.Foundation.WIN32_ERROR.NO_ERROR)
            {
                Common.Log.AddText("Getting usage flags", true, nameof(SetUsageScenario));
                using NpClient<IWindowsServiceFido2Channel> client = Common.GetFido2NamedPipeClient();
                // The scenario is sent as its integer value and the service decides which usages
                // apply to it.
                UsageFlags = client.Proxy.DetermineUsage((int)cpus);
                Common.Log.AddText($"Usage Flag value: {UsageFlags} (Mfa: {UsageFlags.HasFlag(FidoUsageFlags.Mfa)}, Psm: {UsageFlags.HasFlag(FidoUsageFlags.Psm)})", true, nameof(SetUsageScenario));

                // E_NOTIMPL reports the scenario as unsupported when neither usage is enabled;
                // e.g. flags holding only Mfa pass, flags of zero return E_NOTIMPL.
                if (!UsageFlags.HasFlag(FidoUsageFlags.Mfa) && !UsageFlags.HasFlag(FidoUsageFlags.Psm))
                {
                    Common.Log.AddText("Neither MFA or PSM is supported. Return HRESULT.NOTIMPL.", true, nameof(SetUsageScenario));
                    return E_NOTIMPL;
                }
            }

            return hr;
        }

        /// <summary>
        /// Builds the tile view for the scenario; in logon and unlock it returns null, so no tile
        /// is shown, when none of the given SIDs has credentials.
        /// </summary>
        protected override Fenrirex.WDA.FidoCredentialProvider.Views.CredentialView? GetCredentialView(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, CredentialFlag flags, List<string> sids, List<string> usernames)
        {
            Common.Log.AddHeader1("GetCredentialView (SecuritykeyProvider)");
            Common.Log.AddText($"cpus: {cpus}; dwFlags: {flags}, sids: {sids.Count}", true, nameof(GetCredentialView));

            if (sids.Count > 0)
            {
                Common.Log.AddText($"Got sids: {string.Join(",", sids)}", true, nameof(GetCredentialView));
            }
            if (usernames.Count > 0)
            {
                Common.Log.AddText($"Got usernames: {string.Join(",", usernames)}", true, nameof(GetCredentialView));
            }

            // Need to establish which security keys are inserted.
            SetDeviceInfoOptions();

            // Password change always gets the register view; only SecurityKeyRemoveMode turns on
            // its removal behaviour.
            if (cpus == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CHANGE_PASSWORD)
            {
                Common.Log.AddText($"Creating new SecurityKeyRegisterView with remove: {Mode == SecurityKeyProviderMode.SecurityKeyRemoveMode}.", true, nameof(GetCredentialView));
                Fenrirex.WDA.FidoCredentialProvider.Views.SecurityKeyRegisterView view = new Views.SecurityKeyRegisterView(this, sids, usernames, Mode == SecurityKeyProviderMode.SecurityKeyRemoveMode);
                view.AddFields();

                return view;
            }
            else if (cpus == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI)
            {
                // CredUI ignores the SIDs passed in and uses the SID of the identity this process
                // runs as.
                System.Security.Principal.SecurityIdentifier sid = System.Security.Principal.WindowsIdentity.GetCurrent().User;
                Common.Log.AddText($"Creating SecurityKeyLogonView for CredUI with sid {sid.Value}", true, nameof(GetCredentialView));
                var sidTemp = new List<string>
                {
                    sid.Value
                };
                // The last argument forces password-only entry whenever policy does not enable
                // temporary access codes.
                Fenrirex.WDA.FidoCredentialProvider.Views.SecurityKeyLogonView view = new Views.SecurityKeyLogonView(this, sidTemp, usernames, !Policy.EnableTemporaryAccessCode);
                view.AddFields();

                return view;
            }
            else
            {
                // Reached for logon and unlock; the service is asked about each SID in turn.
                if (!IsAnyKeyRegisteredForUser(sids))
                {
                    Common.Log.AddText($"IsAnyKeyRegisteredForUser returned false. Returning null.", true, nameof(GetCredentialView));
                    return null;
                }

                // These three modes show the password capture view instead of the logon view; the
                // reset flag is true only for PasswordLogonResetMode.
                if (Mode == SecurityKeyProviderMode.PasswordLogonCaptureMode ||
                    Mode == SecurityKeyProviderMode.PasswordLogonCaptureOtherMode ||
                    Mode == SecurityKeyProviderMode.PasswordLogonResetMode)
                {
                    Common.Log.AddText($"Creating new PasswordCaptureView with mode: {Mode}", true, nameof(GetCredentialView));
                    Fenrirex.WDA.FidoCredentialProvider.Views.PasswordCaptureView view = new Views.PasswordCaptureView(this, sids, usernames, DefaultSid, Mode == SecurityKeyProviderMode.PasswordLogonResetMode);
                    view.AddFields();

                    return view;
                }

                Common.Log.AddText("Creating default SecurityKeyLogonView", true, nameof(GetCredentialView));
                Fenrirex.WDA.FidoCredentialProvider.Views.SecurityKeyLogonView logonView = new Views.SecurityKeyLogonView(this, sids, usernames, !Policy.EnableTemporaryAccessCode);
                logonView.AddFields();

                Common.Log.AddText("Returning default SecurityKeyLogonView", true, nameof(GetCredentialView));
                return logonView;
            }
        }

        /// <summary>
        /// Zeroes the key in place before the base unadvise; the reference is kept, so later
        /// readers see a non-null array of zeros.
        /// </summary>
        public override int UnAdvise()
        {
            Common.Log.AddHeader1("UnAdvise");

            // Need to clear the array containing the symmetric key.
            if (ProtectedSymmetricKey != null)
            {
                Common.Log.AddText($"Clearing protected symmetric key byte array.", true, nameof(UnAdvise));
                Array.Clear(ProtectedSymmetricKey, 0, ProtectedSymmetricKey.Length);
            }
            
            return base.UnAdvise();
        }

        #endregion Base class methods  

        /// <summary>
        /// Returns null for a null device or for a path with no stored options, because TryGetValue
        /// leaves the out value at its default.
        /// </summary>
        public Fenrirex.WDA.Models.DeviceOptionsMessage? GetDeviceOptions(Fenrirex.WDA.Models.DeviceInfo? info)
        {
            Common.Log.AddHeader1("GetDeviceOptions");
            if (null == info)
            {
                return null;
            }

            Fenrirex.WDA.Models.DeviceOptionsMessage options;
            DeviceOptions.TryGetValue(info.Path, out options);
            Common.Log.AddText($"Device options found: {options != null}", true, nameof(GetDeviceOptions));

            return options;
        }

        /// <summary>
        /// Walks DeviceInfo in order and returns the first key whose AAGUID the service reports as
        /// registered for the SID, or null if none matches; DeviceInfo must already be filled by
        /// SetDeviceInfoOptions. One pipe client serves every query.
        /// </summary>
        public Fenrirex.WDA.Models.DeviceInfo? GetFirstRegisteredKey(string sid)
        {
            Common.Log.AddHeader1("GetFirstRegisteredKey");
            using NpClient<IWindowsServiceFido2Channel> client = Common.GetFido2NamedPipeClient();
            foreach (var k in DeviceInfo)
            {
                if (client.Proxy.UserHasDeviceType(sid, GetDeviceOptions(k).AaGuid))
                {
                    return k;
                }
            }

            return null;
        }

        /// <summary>
        /// Returns the first key whose device type the SID has not registered; a null SID returns
        /// the first inserted key without asking the service, and an empty key list yields null.
        /// </summary>
        public Fenrirex.WDA.Models.DeviceInfo? GetFirstUnregisteredKey(string sid)
        {
            Common.Log.AddHeader1("GetFirstUnregisteredKey");
            using NpClient<IWindowsServiceFido2Channel> client = Common.GetFido2NamedPipeClient();
            foreach (var k in DeviceInfo)
            {
                if (sid == null)
                {
                    return k;
                }
                if (client.Proxy.UserHasDeviceType(sid, GetDeviceOptions(k).AaGuid) == false)
                {
                    return k;
                }
            }

            return null;
        }

        /// <summary>
        /// This method is called only for local logon scenarios, to enumerate all the 
        /// credential providers on the client machine. You can filter out providers.
        /// </summary>
        public int Filter(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, uint dwFlags, IntPtr rgclsidProviders, IntPtr rgbAllow, uint cProviders)
        {
            // Builds a list of provider CLSIDs to hide from policy, then clears the matching allow
            // flags in the caller's array in place.
            Common.Log.AddHeader1("Filter");
            Common.Log.AddText($"cpus: {cpus}", true, nameof(Filter));

            try
            {
                switch (cpus)
                {
                    case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_LOGON:
                    case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_UNLOCK_WORKSTATION:
                    case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CHANGE_PASSWORD:
                        {
                            Common.Log.AddText($"CPUS_LOGON or CPUS_UNLOCK_WORKSTATION or CPUS_CHANGE_PASSWORD called.", true, nameof(Filter));

                            var guidsToBeFiltered = new List<Guid>();
                            // Unlock counts as a logon scenario here, so the logon policies also
                            // apply to the lock screen.
                            bool logonScenario = (cpus == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_LOGON || cpus == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_UNLOCK_WORKSTATION);
                            bool changepassScenario = (cpus == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CHANGE_PASSWORD);

                            // See if anything should be filtered out from the list of available credential providers
                            bool canAddFilter = true;
                            // DisableSecurityKey turns off all filtering in all three scenarios
                            // handled here, so the other providers stay visible when this one is
                            // disabled.
                            if (logonScenario && Policy.DisableSecurityKey)
                            {
                                canAddFilter = false;
                            }
                            if (changepassScenario && Policy.DisableSecurityKey)
                            {
                                canAddFilter = false;
                            }

                            Common.Log.AddText($"Calculated canAddFilter: {canAddFilter}.", true, nameof(Filter));
                            if (canAddFilter)
                            {
                                Common.Log.AddText("Determine if we should disable windows username password logons.", true, nameof(Filter));

                                // Username/password filtering follows the logon policy in logon
                                // and unlock and a separate policy during password change; both
                                // default provider CLSIDs are hidden together.
                                if ((logonScenario && Policy.DisableWindowsUsernamePasswordLogons) ||
                                    (changepassScenario && Policy.DisableWindowsDefaultChangePassword))
                                {
                                    Common.Log.AddText("Adding CLSID_CDefaultProvider to filter list.", true, nameof(Filter));
                                    guidsToBeFiltered.Add(new Guid(CLSID_CDefaultProvider));

                                    Common.Log.AddText("Adding CLSID_CDefaultProviderWin8 to filter list.", true, nameof(Filter));
                                    guidsToBeFiltered.Add(new Guid("60b78e88-ead8-445c-9cfd-0b87f74ea6cd"));
                                }

                                Common.Log.AddText("Determine if we should disable smart card logons.", true, nameof(Filter));

                                if ((logonScenario && Policy.DisableWindowsSmartCardLogons) ||
                                        (changepassScenario && Policy.DisableWindowsSmartCardChangePassword))
                                {
                                    Common.Log.AddText("Adding CLSID_CSmartCardProviderWin8 to filter list.", true, nameof(Filter));
                                    guidsToBeFiltered.Add(new Guid(CLSID_CSmartCardProviderWin8));
                                }

                                // The policies from here on are not tied to a scenario and apply
                                // to logon, unlock and password change alike.
                                if (Policy.DisableWindowsHello4bPinLogons)
                                {
                                    Common.Log.AddText("Adding CLSID_CWinHello4bPinProvider to filter list.", true, nameof(Filter));
                                    guidsToBeFiltered.Add(new Guid(CLSID_CWinHello4bPinProvider));
                                }

                                if (Policy.DisableWindowsHello4bFingerprintLogons)
                                {
                                    Common.Log.AddText("Adding CLSID_CWinHello4bFingerprintProvider to filter list.", true, nameof(Filter));
                                    guidsToBeFiltered.Add(new Guid(CLSID_CWinHello4bFingerprintProvider));
                                }

                                if (Policy.DisableWindowsHello4bFaceLogons)
                                {
                                    Common.Log.AddText("Adding CLSID_CWinHello4bFaceProvider to filter list.", true, nameof(Filter));
                                    guidsToBeFiltered.Add(new Guid(CLSID_CWinHello4bFaceProvider));
                                }

                                if (Policy.DisableWindowsHello4bTrustedSignalLogons)
                                {
                                    Common.Log.AddText("Adding CLSID_CWinHello4bTrustedSignalProvider to filter list.", true, nameof(Filter));
                                    guidsToBeFiltered.Add(new Guid(CLSID_CWinHello4bTrustedSignalProvider));
                                }

                                if (Policy.DisablePicturePasswordLogons)
                                {
                                    Common.Log.AddText("Adding CLSID_CPicturePasswordProvider to filter list.", true, nameof(Filter));
                                    guidsToBeFiltered.Add(new Guid(CLSID_CPicturePasswordProvider));
                                }

                                if (Policy.DisableIrisLogons)
                                {
                                    Common.Log.AddText("Adding CLSID_CIrisProvider to filter list.", true, nameof(Filter));
                                    guidsToBeFiltered.Add(new Guid(CLSID_CIrisProvider));
                                }

                                if (Policy.DisableCloudExperienceLogons)
                                {
                                    Common.Log.AddText("Adding CLSID_CloudExperienceProvider to filter list.", true, nameof(Filter));
                                    guidsToBeFiltered.Add(new Guid(CLSID_CloudExperienceProvider));
                                }

                                if (Policy.DisableFido2Logons)
                                {
                                    Common.Log.AddText("Adding CLSID_CFidoProvider to filter list.", true, nameof(Filter));
                                    guidsToBeFiltered.Add(new Guid(CLSID_CFido2Provider));
                                }

                                // The custom list is comma-separated; an entry that does not parse
                                // as a GUID is logged and skipped without affecting the others.
                                if (!String.IsNullOrEmpty(Policy.DisableCustomLogons))
                                {
                                    Common.Log.AddText($"Adding Custom Logon providers to the list.", true, nameof(Filter));
                                    string[] providers = Policy.DisableCustomLogons.Split(',');

                                    foreach (var p in providers)
                                    {
                                        try
                                        {
                                            Common.Log.AddText($"Adding GUID {p} to filter list.", true, nameof(Filter));
                                            guidsToBeFiltered.Add(new Guid(p));
                                        }
                                        catch (Exception e)
                                        {
                                            Common.Log.AddText($"Unable to add Custom Logon {p}. Error: {e.Message}", true, nameof(Filter));
                                        }
                                    }
                                }

                                // The multi-factor provider is hidden only when its own policy
                                // disables it and the FIDO policy does not.
                                if (Policy.DisableMyIdMultiFactorLogons && !Policy.DisableMyIdFidoLogons)
                                {
                                    Common.Log.AddText("Adding CLSID_MyIdMultiFactorProvider to filter list.", true, nameof(Filter));
                                    guidsToBeFiltered.Add(new Guid(CLSID_MyIdMultiFactorProvider));
                                }
                            }

                            // rgclsidProviders points to cProviders GUIDs of 16 bytes each, and
                            // rgbAllow to the same number of 4-byte BOOL flags; e.g. 3 providers
                            // give 48 and 12 bytes.
                            var size1 = 16 * cProviders;
                            var size2 = 4 * cProviders;
                            var arrayRgclsid = new byte[size1];
                            var arrayRgbAllow = new byte[size2];
                            Marshal.Copy(rgclsidProviders, arrayRgclsid, 0, (int)size1);
                            Marshal.Copy(rgbAllow, arrayRgbAllow, 0, (int)size2);

                            var guid = new byte[16];
                            var tempGuid = Guid.Empty;
                            int ctr = 0;
                            int cnt = 0;

                            // Each pass reads one GUID and advances ctr by 16, while cnt indexes
                            // the matching flag; e.g. the third GUID at ctr 32 has cnt 2, so a
                            // match clears bytes 8 to 11 and sets that BOOL to FALSE.
                            while (ctr < (int)size1)
                            {
                                Buffer.BlockCopy(arrayRgclsid, ctr, guid, 0, 16);

                                ctr = ctr + 16;
                                tempGuid = new Guid(guid);

                                foreach (Guid p in guidsToBeFiltered)
                                {
                                    if (tempGuid.Equals(p))
                                    {
                                        Common.Log.AddText($"Got a guid: {tempGuid}, matches target: {p}", true, nameof(Filter));
                                        Common.Log.AddText($"Clearing bytes at offset: {cnt * 4}", true, nameof(Filter));
                                        // A filter entry listed twice just clears the same flag
                                        // again; flags of unmatched providers keep their incoming
                                        // values.
                                        Array.Clear(arrayRgbAllow, cnt * 4, 4);
                                    }
                                }
                                cnt++;
                            }

                            // Only the allow array is written back, and the CLSID array is read as
                            // input; with filtering disabled the flags are written back unchanged.
                            Marshal.Copy(arrayRgbAllow, 0, rgbAllow, (int)size2);
                            Common.Log.AddText($"Copied back allow array for {size2} bytes.", true, nameof(Filter));
                        }
                        // ERROR_SUCCESS is zero, the same value as S_OK.
                        return (int)Windows.Win32.Foundation.WIN32_ERROR.ERROR_SUCCESS;

                    // CredUI is not filtered, and the caller gets E_NOTIMPL.
                    case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI:
                        {
                            // Not a local logon.
                            Common.Log.AddText($"CPUS_CREDUI called. Returning HRESULT.E_NOTIMPL", true, nameof(Filter));
                            return E_NOTIMPL;
                        }

                    default:
                        Common.Log.AddText($"Default called.", true, nameof(Filter));
                        Common.Log.AddText($"Returning not implemented.", true, nameof(Filter));
                        return E_NOTIMPL;
                }
            }
            catch (Exception e)
            {
                Common.Log.AddText($"Unable to filter credential providers. {e}", true, nameof(Filter));
            }

            // Reached only after a caught exception; if it came before the copy back, the allow
            // flags are left as they arrived.
            return E_NOTIMPL;
        }

        /// <summary>
        /// Passes the incoming serialization through as a struct copy, so its buffer pointer and
        /// size are unchanged, and replaces only the provider CLSID with this provider's.
        /// </summary>
        public int UpdateRemoteCredential(
            ref _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcsIn,
            out _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcsOut)
        {
            Common.Log.AddHeader1("UpdateRemoteCredential");

            pcpcsOut = pcpcsIn;
            pcpcsOut.clsidCredentialProvider = new Guid(Common.SecurityKeyProviderComGuid);

            return 0; //S_OK
        }

        #region Event Handlers

        /// <summary>
        /// Both handlers pass into DeviceArrivedRemoved with a flag giving the direction of the
        /// change.
        /// </summary>
        private void DeviceArrived(object sender, YubiKeyDeviceEventArgs e)
        {
            DeviceArrivedRemoved(true, e);
        }

        private void DeviceRemoved(object sender, YubiKeyDeviceEventArgs e)
        {
            DeviceArrivedRemoved(false, e);
        }

        /// <summary>
        /// Rebuilds the key list and reloads tiles only when the number of usable FIDO2 keys
        /// changed; e.g. two keys before and one after triggers a reload, while a refresh that ends
        /// with the same count does nothing.
        /// </summary>
        private void DeviceArrivedRemoved(bool arrived, YubiKeyDeviceEventArgs e)
        {
            Common.Log.AddText($"Device arrived / removed for {e.Device}", true, nameof(DeviceArrivedRemoved));
            Common.Log.AddText($"Arrived is {arrived}", true, nameof(DeviceArrivedRemoved));

            // Get the registered key values 
            int last = DeviceInfo.Count;
            SetDeviceInfoOptions();

            Common.Log.AddText($"Previous device count: {last}, Device info count: {DeviceInfo.Count}", true, nameof(DeviceArrivedRemoved));

            // If the key count has changed, reload the credential providers
            if (last != DeviceInfo.Count)
            {
                Common.Log.AddText("Security key status change. Reloading credential providers.", true, nameof(DeviceArrivedRemoved));

                // A key inserted during password change switches to register mode before the
                // reload, so the next GetCredentialView call sees the new mode.
                if(arrived && GetCurrentUsage() == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CHANGE_PASSWORD)
                {
                    Common.Log.AddText("Detected key insertion during password change", true, nameof(DeviceArrivedRemoved));
                    Mode = SecurityKeyProviderMode.SecurityKeyRegisterMode;
                }

                AdviseCredentialsChanged();
            }
        }

        /// <summary>
        /// Both collections are replaced before the service is contacted, so after a null reply or
        /// an exception they hold only what was added in this pass, never stale entries.
        /// </summary>
        private void SetDeviceInfoOptions()
        {
            Common.Log.AddHeader1("SetDeviceInfoOptions");

            try
            {
                Common.Log.AddText("Clearing device options ....", true, nameof(SetDeviceInfoOptions));
                DeviceInfo = new List<Fenrirex.WDA.Models.DeviceInfo>();
                DeviceOptions = new Dictionary<string, Fenrirex.WDA.Models.DeviceOptionsMessage>();

                Common.Log.AddText("Sending devices message ...", true, nameof(SetDeviceInfoOptions));
                using (NpClient<IWindowsServiceFido2Channel> client = Common.GetFido2NamedPipeClient())
                {
                    var message = client.Proxy.GetDevicesMessage();

                    if (null == message)
                    {
                        Common.Log.AddText($"Received null response. An exception may have occurred in the windows service. Returning.", true, nameof(SetDeviceInfoOptions));
                        return;
                    }

                    Common.Log.AddText($"Received: {message}. Enumerating devices ...", true, nameof(SetDeviceInfoOptions));

                    foreach (var device in message.Devices)
                    {
                        // Windows Hello devices are skipped, and only devices whose options report
                        // FIDO2 are kept; options are fetched per device over the same pipe
                        // client.
                        if (!device.IsWindowsHelloDevice())
                        {
                            var options = client.Proxy.GetDeviceOptionsMessage(device.Path);
                            if (options.IsFido2)
                            {
                                DeviceInfo.Add(device);
                                Common.Log.AddText($"Adding device option for {device.Path}", true, nameof(SetDeviceInfoOptions));
                                // Add throws on a repeated path; the catch below then ends the
                                // enumeration with the lists as filled so far.
                                DeviceOptions.Add(device.Path, options);
                            }
                        }
                    }
                }

            }
            catch (Exception e)
            {
                Common.Log.AddText($"Error occurred detecting key. {e}", true, nameof(SetDeviceInfoOptions));
            }
        }

        #endregion Event Handlers

        /// <summary>
        /// Returns true at the first SID the service reports as having credentials; an empty list
        /// returns false without any query.
        /// </summary>
        private bool IsAnyKeyRegisteredForUser(List<string> sids)
        {
            Common.Log.AddHeader1("IsAnyKeyRegisteredForUser");

            using (NpClient<IWindowsServiceFido2Channel> client = Common.GetFido2NamedPipeClient())
            {
                foreach (var sid in sids)
                {
                    if (client.Proxy.UserHasCredentials(sid))
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Starts the service only when it is fully stopped and leaves other states, such as a
        /// pending start, alone. After starting, it waits a fixed second and logs the status
        /// without checking that the service reached Running.
        /// </summary>
        private async Task StartWindowsService(string name)
        {
            Common.Log.AddHeader2("StartWindowsService");
            System.ServiceProcess.ServiceController serviceController = new System.ServiceProcess.ServiceController(name);
            Common.Log.AddText($"Service status: {serviceController.Status}", true, nameof(StartWindowsService));

            if (System.ServiceProcess.ServiceControllerStatus.Stopped == serviceController.Status)
            {
                Common.Log.AddText("Service is stopped, attempting to start service.", true, nameof(StartWindowsService));
                serviceController.Start();

                await Task.Delay(1000);
                Common.Log.AddText($"Service status is now: {serviceController.Status}", true, nameof(StartWindowsService));
            }
        }
    }
}
