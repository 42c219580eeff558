using System;
using System.Diagnostics;
using Fenrirex.Core;

namespace Fenrirex.WindowsService
{
    /// <summary>
    /// The channels the service serves to the server's other processes over its named pipes: the
    /// licence channel, the RADIUS authentication channel and the device events of the management
    /// console. Each call does its work through Core in the service's process.
    /// </summary>
    public class Host : IWindowsServiceLicenceChannel, IWindowsServiceAuthenticationChannel, IWindowsServiceAuthentication, IWindowsServiceCmsEventsChannel
    {
        /// <summary>
        /// True where the product's licence is installed, in force, activated and not overused;
        /// a licence that cannot be checked counts as none.
        /// </summary>
        public bool IsLicenceValid(LicenceProducts product)
        {
            Service.Log.AddText(string.Format("Licence channel: IsLicenceValid({0})", product));
            try
            {
                return Singleton.Instance().GetLicenceManager().LicenceValidated(product);
            }
            catch (Exception ex)
            {
                Service.Log.AddText(string.Format("Licence channel: the licence could not be checked. {0}", ex));
                return false;
            }
        }

        /// <summary>
        /// The licences used (Item1) and bought (Item2), as last counted; null without a licence.
        /// </summary>
        public Tuple<int, int> GetUsageCount(LicenceProducts product)
        {
            Service.Log.AddText(string.Format("Licence channel: GetUsageCount({0})", product));
            var usage = Singleton.Instance().GetLicenceManager().GetLicenceUsage(product);
            return usage == null ? null : Tuple.Create(usage.LicencesUsed, usage.LicenceQuantity);
        }

        /// <summary>
        /// Counts the licences used in the directory again, then answers as GetUsageCount.
        /// </summary>
        public Tuple<int, int> UpdateUsageCount(LicenceProducts product)
        {
            Service.Log.AddText(string.Format("Licence channel: UpdateUsageCount({0})", product));
            Singleton.Instance().GetLicenceManager().GetLicenceUsage(product)?.UpdateLicencesUsed();
            return GetUsageCount(product);
        }

        /// <summary>
        /// Authenticates a RADIUS logon, the MFA licence checked. A failure inside answers
        /// StatusServer, as Core answers its own failures, so that it does not read as a rejection.
        /// </summary>
        public RadiusReturnData AuthenticateRadius(string accountName, string passcode, string IPAddress, string sourceIPAddress)
        {
            try
            {
                return new Authenticate(Service.Log, Singleton.Instance().GetGlobalSettings(), true).AuthenticateRadiusAccount(accountName, passcode, IPAddress, sourceIPAddress);
            }
            catch (Exception ex)
            {
                Service.Log.AddText(string.Format("Authentication channel: error authenticating {0}. {1}", accountName, ex));
                return new RadiusReturnData { RadiusReturnCode = RadiusRfcCodes.StatusServer, AdPassword = string.Empty };
            }
        }

        /// <summary>
        /// Answers true: the caller reached a running service.
        /// </summary>
        public bool TestConnection()
        {
            Service.Log.AddText("Authentication channel: TestConnection");
            return true;
        }

        public void TokenHardwareAdded(string accountName, string deviceId, DeviceTypes deviceType, bool enabled)
        {
            WriteDeviceEvent(string.Format("The {0} device {1} was added to the account {2} ({3}).", deviceType, deviceId, accountName, enabled ? "enabled" : "disabled"));
        }

        public void TokenHardwareRemoved(string deviceId, DeviceTypes deviceType)
        {
            WriteDeviceEvent(string.Format("The {0} device {1} was removed.", deviceType, deviceId));
        }

        public void TokenHardwareEnabled(string deviceId, DeviceTypes deviceType, bool enabled)
        {
            WriteDeviceEvent(string.Format("The {0} device {1} was {2}.", deviceType, deviceId, enabled ? "enabled" : "disabled"));
        }

        /// <summary>
        /// Records a device change that Core's alerts report for the card management system
        /// (GlobalSettings.CmsSettings), in the service's log and the Application event log.
        /// </summary>
        private static void WriteDeviceEvent(string message)
        {
            Service.Log.AddText("Device events channel: " + message);
            Service.ApplicationLog.WriteEntry(message, EventLogEntryType.Information, 1960);
        }
    }
}
