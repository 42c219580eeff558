namespace Fenrirex.WindowsService
{
    /// <summary>
    /// Helpers of the server service.
    /// </summary>
    public static class Common
    {
        /// <summary>
        /// The Application event log, written with the service's own event source.
        /// </summary>
        public static EventLog GetApplicationLog(Logfile log)
        {
            log.AddText("Opening the Application event log with the source " + Fenrirex.Core.EventLogs.FenrirexServerService + ".");
            return new EventLog(new System.Diagnostics.EventLog("Application", ".", Fenrirex.Core.EventLogs.FenrirexServerService));
        }
    }
}
