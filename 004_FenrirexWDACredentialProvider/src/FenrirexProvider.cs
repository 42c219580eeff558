/*
 * A COM-visible credential provider that also acts as a credential provider filter. The
 * constructor sets up logging, loads Policy and starts the Windows service if it is stopped.
 * Initialize then opens the named pipe, polls the service until it reports operational, and checks
 * LAN status when policy needs it. SetUsageScenario asks the service over that pipe which usage
 * flags apply, and GetCredentialView combines those flags with Mode to pick a logon or
 * password-change view. Separately, Filter clears the allow flags of other providers whose CLSIDs
 * policy disables, and IsSupported gates each scenario on the MFA and PSM policy switches.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.ServiceProcess;
using System.Threading.Tasks;
using Fenrirex.Core;
using Fenrirex.WDA.CredentialProvider.Interop;
using Fenrirex.WDA.CredentialProvider.Views;

namespace Fenrirex.WDA.CredentialProvider
{
    /// <summary>
    /// The Guid is the COM class identifier, and changing it breaks any registration that refers to
    /// it.
    /// </summary>
    [ComVisible(true)]
    [Guid("00006d49-0000-0000-b090-00006b0b0000")]
    [ClassInterface(ClassInterfaceType.None)]
    [ProgId("Fenrirex.WDA.CredentialProvider")]
    public class FenrirexProvider : CredentialProvider, ICredentialProviderFilter
    {
        /// <summary>
        /// Read by GetCredentialView, where the four password reset modes force PasswordChangeView
        /// regardless of UsageFlags.
        /// </summary>
        public ProviderMode Mode;
        /// <summary>
        /// Static, so shared by every provider instance in the process; it starts at
        /// DateTime.MinValue.
        /// </summary>
        public static DateTime LastOtherUserBlankPasswordResult = DateTime.MinValue;

        public string DefaultSid;

        /// <summary>
        /// Set by Initialize from the polling result; false until then.
        /// </summary>
        public bool ServiceOperational { get; private set; }
        public bool WorkstationOnLan { get; private set; }
        public Policy Policy { get; private set; }
        /// <summary>
        /// Created on the first Initialize and reused afterwards. It is null before that, so
        /// SetUsageScenario and Common.DrawGrid need Initialize to have run first.
        /// </summary>
        public ServiceNamedPipe NamedPipe { get; private set; }

        /// <summary>
        /// Determines default view UI display. MFA is prioritised for MFA scenario.
        /// </summary>
        public UsageFlags UsageFlags { get; private set; }

        public string OldPassword;
        public string PasswordResetCode;
        public string OtherUsername;

        public FenrirexProvider()
        {
            // Each step has its own try, so a failure in one still lets the following steps run.
            try
            {
                // A failure in either call is ignored without logging; later Common.Log calls then
                // depend on whether the log was created.
                Singleton.Initialise(new ProcessSettings(ProcessType.CP));
                Common.InitialiseLog();
            }
            catch
            {

            }

            try
            {
                Common.Log.AddText("Load Policy ....", true);
                // If Load throws, the exception is logged and Policy keeps whatever values the new
                // object holds at that point.
                Policy = new Policy();
                Policy.Load();
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception loading policy. {ex}", true);
            }

            try
            {
                Common.Log.AddText("Check if windows service is running ....", true);
                // Blocks the constructor until the start attempt and its one-second pause finish.
                // A missing service or a failed start is logged, not thrown.
                StartWindowsService("FenrirexWDA").GetAwaiter().GetResult();
            }
            catch (Exception ex)
            {
                Common.Log.AddText($"Exception checking windows service. {ex}", true);
            }
        }

        /// <summary>
        /// Windows passes cProviders CLSIDs, 16 bytes each, in rgclsidProviders and a parallel
        /// array of 4-byte BOOLs in rgbAllow. Zeroing a BOOL disallows the provider at the same
        /// position.
        /// </summary>
        public int Filter(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, uint dwFlags, IntPtr rgclsidProviders, IntPtr rgbAllow, uint cProviders)
        {
            Common.Log.AddHeader1("Filter");
            Common.Log.AddText($"cpus: {cpus}", true);

            try
            {
                switch (cpus)
                {
                    case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_LOGON:
                    case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_UNLOCK_WORKSTATION:
                    case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CHANGE_PASSWORD:
                        Common.Log.AddText("CPUS_LOGON or CPUS_UNLOCK_WORKSTATION or CPUS_CHANGE_PASSWORD or CPUS_CREDUI called.", true);

                        var filterProviders = new List<Guid>();
                        // Logon and unlock share one set of policy switches, while password change
                        // uses its own.
                        var interactiveLogon = cpus == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_LOGON || cpus == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_UNLOCK_WORKSTATION;
                        var changePassword = cpus == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CHANGE_PASSWORD;

                        // When this ends false, filterProviders stays empty and every allow flag
                        // is copied back unchanged.
                        var canAddFilter = true;
                        if (interactiveLogon && Policy.DisableMFA)
                            canAddFilter = false;

                        if (changePassword && Policy.DisableMFA && Policy.DisablePSM)
                            canAddFilter = false;

                        if (cpus == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI && Policy.DisableMFACredentialPrompting)
                            canAddFilter = false;

                        Common.Log.AddText($"Calculated canAddFilter: {canAddFilter}.", true);

                        if (canAddFilter)
                        {
                            // Configure providers to disable when needed

                            Common.Log.AddText($"Determine if we should disable windows username password logons.", true);
                            // && binds tighter than ||, so this reads (logon and logons disabled)
                            // or (password change and default change disabled).
                            if (interactiveLogon && Policy.DisableWindowsUsernamePasswordLogons ||
                                changePassword && Policy.DisableWindowsDefaultChangePassword)
                            {
                                Common.Log.AddText("Adding CLSID_CDefaultProvider to filter list.", true);
                                filterProviders.Add(Guid.Parse(Common.CLSID_CDefaultProvider));

                                Common.Log.AddText("Adding CLSID_CDefaultProviderWin8 to filter list.", true);
                                filterProviders.Add(Guid.Parse(Common.CLSID_CDefaultProviderWin8));
                            }

                            Common.Log.AddText($"Determine if we should disable smart card logons.", true);
                            if (interactiveLogon && Policy.DisableWindowsSmartCardLogons ||
                                changePassword && Policy.DisableWindowsSmartCardChangePassword)
                            {
                                Common.Log.AddText("Adding CLSID_CSmartCardProviderWin8 to filter list.", true);
                                filterProviders.Add(Guid.Parse(Common.CLSID_CSmartCardProviderWin8));
                            }

                            // Not valid on older OS's but adding for reference.
                            if (Policy.DisableWindowsHello4bPinLogons)
                            {
                                // This check and the provider checks after it ignore the scenario,
                                // so they apply to password change as well as logon.
                                Common.Log.AddText("Adding CLSID_CWinHello4bPinProvider to filter list.", true);
                                filterProviders.Add(Guid.Parse(Common.CLSID_CWinHello4bPinProvider));
                            }

                            // Not valid on older OS's but adding for reference.
                            if (Policy.DisableWindowsHello4bFingerprintLogons)
                            {
                                Common.Log.AddText("Adding CLSID_CWinHello4bFingerprintProvider to filter list.", true);
                                filterProviders.Add(Guid.Parse(Common.CLSID_CWinHello4bFingerprintProvider));
                            }

                            // Not valid on older OS's but adding for reference.
                            if (Policy.DisableWindowsHello4bFaceLogons)
                            {
                                Common.Log.AddText("Adding CLSID_CWinHello4bFaceProvider to filter list.", true);
                                filterProviders.Add(Guid.Parse(Common.CLSID_CWinHello4bFaceProvider));
                            }

                            // Not valid on older OS's but adding for reference.
                            if (Policy.DisableWindowsHello4bTrustedSignalLogons)
                            {
                                Common.Log.AddText("Adding CLSID_CWinHello4bTrustedSignalProvider to filter list.", true);
                                filterProviders.Add(Guid.Parse(Common.CLSID_CWinHello4bTrustedSignalProvider));
                            }

                            if (Policy.DisablePicturePasswordLogons)
                            {
                                Common.Log.AddText("Adding CLSID_CPicturePasswordProvider to filter list.", true);
                                filterProviders.Add(Guid.Parse(Common.CLSID_CPicturePasswordProvider));
                            }

                            if (Policy.DisableIrisLogons)
                            {
                                Common.Log.AddText("Adding CLSID_CIrisProvider to filter list.", true);
                                filterProviders.Add(Guid.Parse(Common.CLSID_CIrisProvider));
                            }

                            if (Policy.DisableCloudExperienceLogons)
                            {
                                Common.Log.AddText("Adding CLSID_CloudExperienceProvider to filter list.", true);
                                filterProviders.Add(Guid.Parse(Common.CLSID_CloudExperienceProvider));
                            }

                            if (Policy.DisableFido2Logons)
                            {
                                Common.Log.AddText("Adding CLSID_CFidoProvider to filter list.", true);
                                filterProviders.Add(Guid.Parse(Common.CLSID_CFidoProvider));
                            }

                            // DisableCustomLogons is split on commas and each entry is parsed
                            // separately. A malformed entry, including the empty entry after a
                            // trailing comma, is logged and skipped while the rest still apply.
                            if (!string.IsNullOrEmpty(Policy.DisableCustomLogons))
                            {
                                Common.Log.AddText("Adding Custom Logon providers to the list.", true);
                                var list = Policy.DisableCustomLogons.Split(',');
                                foreach (var c in list)
                                {
                                    try
                                    {
                                        Common.Log.AddText($"Adding GUID {c} to filter list.", true);
                                        filterProviders.Add(Guid.Parse(c));
                                    }
                                    catch (Exception ex)
                                    {
                                        Common.Log.AddText($"Unable to add Custom Logon {c}. Error: {ex.Message}", true);
                                    }
                                }
                            }

                            // The MyId FIDO provider is filtered only when its own switch is on
                            // and the MyId multi-factor switch is off.
                            if (Policy.DisableMyIdFidoLogons && !Policy.DisableMyIdMultiFactorLogons)
                            {
                                Common.Log.AddText($"Adding CLSID_MyIdFidoProvider to filter list.", true);
                                filterProviders.Add(Guid.Parse(Common.CLSID_MyIdFidoProvider));
                            }
                        }

                        // Sizes are in bytes, 16 per CLSID and 4 per BOOL; for 3 providers that is
                        // 48 and 12.
                        var pBytes = 16 * cProviders;
                        var pBoolean = 4 * cProviders;
                        byte[] rgProviders = new byte[pBytes];
                        byte[] rgProvidersAllow = new byte[pBoolean];

                        // Copy data from ptr to managed byte arrays for processing.
                        Marshal.Copy(rgclsidProviders, rgProviders, 0, (int)pBytes);
                        // Both native arrays are copied into managed buffers and edited there, and
                        // only the allow array is written back.
                        Marshal.Copy(rgbAllow, rgProvidersAllow, 0, (int)pBoolean);

                        var varSize = 16;
                        var varByteArray = new byte[varSize];
                        var oGuid = Guid.Empty;

                        var pIndex = 0;
                        var boolIndex = 0;

                        // Iterate through guids to find a match and clear boolean array accordingly.
                        while (pIndex < pBytes)
                        {
                            // Offset and counter
                            Buffer.BlockCopy(rgProviders, pIndex, varByteArray, 0, varSize);
                            pIndex = pIndex + varSize;
                            // Guid(byte[]) reads the first three fields little-endian, the same
                            // layout a native GUID has in memory, so these compare correctly with
                            // the parsed strings.
                            oGuid = new Guid(varByteArray);

                            //Compare each guid against our list of target guids.
                            foreach (var filter in filterProviders)
                            {
                                if (oGuid.Equals(filter))
                                {
                                    Common.Log.AddText($"Got a guid: {oGuid}, matches target: {filter}", true);
                                    Common.Log.AddText($"Clearing bytes at offset: {boolIndex * 4}", true);
                                    // With 3 providers, a match on the second CLSID (bytes 16 to
                                    // 31) has boolIndex 1 and zeroes bytes 4 to 7. A GUID listed
                                    // twice just clears the same slot again.
                                    Array.Clear(rgProvidersAllow, boolIndex * 4, 4); // boolIndex = current 32bit (4 byte value) that relates to this guid
                                }
                            }

                            //Count boolean array index
                            boolIndex++;
                        }

                        //Copy filtered rgProvidersAllow back out.
                        Marshal.Copy(rgProvidersAllow, 0, rgbAllow, (int)pBoolean);
                        Common.Log.AddText($"Copied back allow array for {pBoolean} bytes.", true);

                        // S_OK is returned even when nothing was filtered; unmatched providers
                        // keep the allow value Windows sent.
                        var result = HRESULT.S_OK;
                        return (int)result;

                    // This scenario is not filtered, and the allow array is left untouched.
                    case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI:
                        Common.Log.AddText("CPUS_CREDUI called. Returning HRESULT.E_NOTIMPL", true);
                        return (int)HRESULT.E_NOTIMPL;

                    default:
                        Common.Log.AddText("Default called.", true);
                        Common.Log.AddText("Returning not implemented.", true);

                        return (int)HRESULT.E_NOTIMPL;
                }
            }
            catch (Exception ex)
            {
                // An exception thrown before the copy-back leaves rgbAllow exactly as Windows
                // passed it.
                Common.Log.AddText($"Unable to filter credential providers. {ex}", true);
                return (int)HRESULT.E_NOTIMPL;
            }
        }

        public int UpdateRemoteCredential(ref _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcsIn, out _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION pcpcsOut)
        {
            Common.Log.AddHeader1("UpdateRemoteCredential");
            // The out parameter must be assigned before returning, so an empty serialization goes
            // back with E_NOTIMPL.
            pcpcsOut = new _CREDENTIAL_PROVIDER_CREDENTIAL_SERIALIZATION();
            return (int)HRESULT.E_NOTIMPL;
        }

        protected override bool IsSupported(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, CredentialFlag flags)
        {
            Common.Log.AddHeader1("IsSupported");
            Common.Log.AddText($"cpus: {cpus}; dwFlags: {flags}", true);
            Common.Log.AddText($"Credential flags values: {Common.GetCredentialFlagsAsText(flags)}", true);

            // Logon, unlock and password change are supported when MFA or PSM is enabled; for
            // example, DisableMFA true with DisablePSM false gives true.
            switch (cpus)
            {
                case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CHANGE_PASSWORD:
                    var result = (!Policy.DisableMFA || !Policy.DisablePSM);
                    Common.Log.AddText($"Usage Scenario CPUS_CHANGE_PASSWORD returning result: {result}", true);
                    return result;

                case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_LOGON:
                case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_UNLOCK_WORKSTATION:
                    result = (!Policy.DisableMFA || !Policy.DisablePSM);
                    Common.Log.AddText($"Usage Scenario CPUS_LOGON or CPUS_UNLOCK_WORKSTATION: returning result: {result}", true);
                    return result;

                case _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CREDUI:

                    Common.Log.AddText($"Usage Scenario CPUS_CREDUI got Policy.DisableMFA: {Policy.DisableMFA}, Policy.DisableMFACredentialPrompting: {Policy.DisableMFACredentialPrompting}, Policy.DisablePSM: {Policy.DisablePSM}", true);
                    // For example, DisableMFA false, DisableMFACredentialPrompting true and
                    // DisablePSM true give false. Any setting with PSM enabled gives true, unless
                    // the flag check below overrides it.
                    result = (!Policy.DisableMFA && !Policy.DisableMFACredentialPrompting) || (!Policy.DisablePSM);
                    // Even when policy allows the scenario, this flag combination makes the
                    // provider decline.
                    if (result && flags.HasFlag(CredentialFlag.CREDUIWIN_AUTHPACKAGE_ONLY) && flags.HasFlag(CredentialFlag.CREDUIWIN_ENUMERATE_CURRENT_USER))
                    {
                        Common.Log.AddText("CREDUIWIN_AUTHPACKAGE_ONLY and CREDUIWIN_ENUMERATE_CURRENT_USER flags are set, returning false.", true);
                        result = false;
                    }
                    Common.Log.AddText($"Usage Scenario CPUS_CREDUI returning result: {result}", true);
                    return result;

                default:
                    // Every other scenario is declined.
                    Common.Log.AddText("Usage Scenario CPUS_PLAP or CPUS_INVALID  returning false.", true);
                    return false;
            }
        }

        protected override void Initialize(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, CredentialFlag flags)
        {
            Common.Log.AddHeader1("Initialize");
            Common.Log.AddText($"cpus: {cpus}; dwFlags: {flags}", true);

            try
            {
                Common.Log.AddText("Creating named pipe.", true);
              
                // Keeps one pipe across repeated Initialize calls.
                if (NamedPipe == null)
                   NamedPipe = new ServiceNamedPipe();

                Common.Log.AddText("Determining if windows service is available.", true);
                // This can block for up to FenrirexWDAServiceAccessTimeout attempts, with about
                // one second each, before giving up.
                ServiceOperational = DetermineServiceAvailable().GetAwaiter().GetResult();

                Common.Log.AddText($"ServiceOperational: {ServiceOperational}", true);
                Common.Log.AddText($"Determining we need to check if the workstation is on a LAN.", true);

                // When the service is not operational, WorkstationOnLan is not refreshed and keeps
                // its earlier value, which is false on a new instance.
                if (ServiceOperational)
                {
                    // Decide if we need to check if the machine is on the LAN because we have policies that need to check this.
                    if (Policy.DisableWDAOnLAN || Policy.DisableDevicelessAuthOffline)
                    {
                        Common.Log.AddText($"Policy.DisableWDAOnLAN {Policy.DisableWDAOnLAN}, Policy.DisableDevicelessAuthOffline {Policy.DisableDevicelessAuthOffline}", true);
                        WorkstationOnLan = DetermineWorkstationOnLan();
                        Common.Log.AddText($"WorkstationOnLan: {WorkstationOnLan}", true);
                    }
                }
            }
            catch (Exception ex)
            {
                // The exception is swallowed, and ServiceOperational and WorkstationOnLan keep
                // whatever was set before it was thrown.
                Common.Log.AddText($"Exception initializing credential provider. {ex}", true);
            }
        }

        public override int SetUsageScenario(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, uint dwFlags)
        {
            Common.Log.AddHeader1("SetUsageScenario (FenrirexProvider)");

            // Only a zero (S_OK) base result goes on to the usage check; any other HRESULT is
            // returned as is.
            var result = base.SetUsageScenario(cpus, dwFlags);
            Common.Log.AddText($"Got result {result} from base.SetUsageScenario", true);

            if (result == 0)
            {
                Common.Log.AddText($"Getting usage flags", true);

                // Needs the pipe created in Initialize. The service's integer reply for this
                // scenario is reinterpreted as UsageFlags bits.
                UsageFlags = (UsageFlags)NamedPipe.DetermineUsage((int)cpus);
                Common.Log.AddText($"Usage Flag value: {UsageFlags} (Mfa: {UsageFlags.HasFlag(UsageFlags.Mfa)}, Psm: {UsageFlags.HasFlag(UsageFlags.Psm)})", true);

                // A scenario where the service allows neither MFA nor PSM is refused with
                // E_NOTIMPL, even though the base accepted it.
                if (UsageFlags.HasFlag(UsageFlags.Mfa) == false && UsageFlags.HasFlag(UsageFlags.Psm) == false)
                {
                    Common.Log.AddText("Neither MFA or PSM is supported. Return HRESULT.NOTIMPL.", true);
                    return (int)HRESULT.E_NOTIMPL;
                }
            }

            return result;
        }

        protected override CredentialView GetCredentialView(_CREDENTIAL_PROVIDER_USAGE_SCENARIO cpus, CredentialFlag flags, List<string> sids, List<string> usernames)
        {
            // The first matching rule wins: password change scenario or a reset Mode, then MFA
            // with Push, then MFA with Oidc, then MFA alone, else PasswordLogonView. For example,
            // Mfa|Push|Oidc gives PushLogonView, and Psm alone gives PasswordLogonView.
            Common.Log.AddHeader1("GetCredentialView");
            Common.Log.AddText($"cpus: {cpus}; dwFlags: {flags}, sids: {sids.Count}", true);
            // Determine correct MVVM UI to present to user

            if (cpus == _CREDENTIAL_PROVIDER_USAGE_SCENARIO.CPUS_CHANGE_PASSWORD ||
                Mode == ProviderMode.PasswordResetLogon ||
                Mode == ProviderMode.PasswordResetLogonOther ||
                Mode == ProviderMode.ResetCodeLogon ||
                Mode == ProviderMode.ResetOidcLogon)
            {
                Common.Log.AddText($"Mode: {Mode}", true);
                Common.Log.AddText("Creating PasswordChangeView", true);
                // The current PasswordResetCode is handed over as is and may be null.
                var view = new PasswordChangeView(this, sids, usernames, PasswordResetCode);
                view.AddFields();

                Common.Log.AddText("Returning PasswordChangeView", true);
                return view;
            }

            // If we have both, prefer mfa over psm
            if (UsageFlags.HasFlag(UsageFlags.Mfa) && UsageFlags.HasFlag(UsageFlags.Push))
            {
                Common.Log.AddText("Found MFA and Push usage flags. Creating PushLogonView", true);
                var view = new PushLogonView(this, sids, usernames);
                // Each view fills its fields with AddFields before it is returned.
                view.AddFields();

                Common.Log.AddText("Returning PushLogonView", true);
                return view;
            }
            if (UsageFlags.HasFlag(UsageFlags.Mfa) && UsageFlags.HasFlag(UsageFlags.Oidc))
            {
                Common.Log.AddText("Found MFA and Oidc usage flags. Creating OidcLogonView", true);
                var view = new OidcLogonView(this, sids, usernames);
                view.AddFields();

                Common.Log.AddText("Returning OidcLogonView", true);
                return view;
            }
            else if (UsageFlags.HasFlag(UsageFlags.Mfa))
            {
                Common.Log.AddText("Found MFA usage flag. Creating MfaLogonView", true);
                var view = new MfaLogonView(this, sids, usernames);
                view.AddFields();

                Common.Log.AddText("Returning MfaLogonView", true);
                return view;
            }

            Common.Log.AddText("Creating PasswordLogonView", true);
            var view2 = new PasswordLogonView(this, sids, usernames);
            view2.AddFields();

            Common.Log.AddText("Returning PasswordLogonView", true);
            return view2;
        }

        public override int UnAdvise()
        {
            Common.Log.AddHeader1("UnAdvise");
            return base.UnAdvise();
        }

        private async Task StartWindowsService(string name)
        {
            Common.Log.AddHeader2("StartWindowsService");

            var sc = new ServiceController(name);
            Common.Log.AddText($"Service status: {sc.Status}", true);

            // Only a Stopped service is started; running and pending states are left alone.
            if (sc.Status == ServiceControllerStatus.Stopped)
            {
                Common.Log.AddText("Service is stopped, attempting to start service.", true);
                sc.Start();
                // A fixed one-second pause; readiness is checked separately by
                // DetermineServiceAvailable during Initialize.
                await Task.Delay(1000);
                Common.Log.AddText($"Service status is now: {sc.Status}", true);
            }
        }

        private async Task<bool> DetermineServiceAvailable()
        {
            Common.Log.AddHeader2("DetermineServiceAvailable");
            // Tries up to FenrirexWDAServiceAccessTimeout times, and each failed try pauses a
            // second in CheckOperational. A value of 5 with the service never ready makes 5 pipe
            // calls over about five seconds, and zero or less skips the loop and returns false.
            for (var i = 0; i < Policy.FenrirexWDAServiceAccessTimeout; i++)
            {
                var result = await CheckOperational();
                if (result == (int)ServiceStatus.Operational)
                {
                    Common.Log.AddText("Service is operational, returning true.", true);
                    return true;
                }
            }

            Common.Log.AddText("Service is not operational, returning false.", true);
            return false;
        }

        private async Task<int> CheckOperational()
        {
            Common.Log.AddHeader2("CheckOperational");

            var result = NamedPipe.ServiceOperational();
            Common.Log.AddText($"Got result: {result}", true);
            // Returns at once when operational, so a ready service adds no delay.
            if (result == (int)ServiceStatus.Operational)
                return result;

            await Task.Delay(1000);

            return result;
        }

        private bool DetermineWorkstationOnLan()
        {
            Common.Log.AddHeader2("DetermineWorkstationOnLan");

            var result = 0;

            Common.Log.AddText("Detecting workstation status, calling namedpipe WorkstationOnlan() ", true);
            result = NamedPipe.WorkstationOnlan();

            // Any positive reply counts as on LAN, and zero or a negative reply counts as off.
            Common.Log.AddText($"WorkstationOnLAN result: {result}", true);

            //When 1 = On LAN. Anything else = 0
            return result > 0;
        }
    }
}
