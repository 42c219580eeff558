/*
 * Holds the process-wide shared objects as static fields: the text log, the policy and the
 * authentication server manager. It also provides small helpers for embedded resources, XML and
 * nested exceptions. Each Initialise method creates its object only while the field is still null,
 * so repeated calls do nothing after the first success. The calls must run in order:
 * InitialisePolicy and InitialiseAsm write to Log, and InitialiseAsm also reads Policy. Failures
 * are reported to the Windows Event log instead of being thrown.
 */
using System;
using System.IO;
using System.Xml;
using System.Text;
using System.Reflection;
using System.Diagnostics;
using System.Globalization;

using Fenrirex.Core;


namespace Fenrirex.ADFS.Agent
{
    public static class Common
    {
        /* *************************************************************
         * The text log file will be named using the following string.
         * Where the {0} will be replaced with the date as YEAR, MONTH
         * and DAY e.g. FenrirexAdfsAgent-20180828.log
         ************************************************************* */
        const string LogfileName = "FenrirexAdfsAgent-{0}.log";

        /// <summary>
        /// Created by InitialisePolicy. Its registry values load on the first
        /// ToAuthenticationServerManagerPolicy call.
        /// </summary>
        public static AdfsAgentPolicy Policy;
        /// <summary>
        /// Created by InitialiseAsm from the loaded policy and shared by every sign-in.
        /// </summary>
        public static AuthenticationServerManager AuthenticationServerManager;
        /// <summary>
        /// Created once by InitialiseLog. The other methods here use it directly, so InitialiseLog
        /// must run before them.
        /// </summary>
        public static Logfile Log;

        /// <summary>
        /// Overwritten by every IsAvailableForUser call, so it holds the most recent lookup from
        /// any sign-in. ValidateProofData reads the per-sign-in value from the auth context
        /// instead.
        /// </summary>
        public static bool isMfaUser = false;

        /// <summary>
        /// Created by whichever of InitialiseLog or InitialiseAsm runs first, then reused.
        /// </summary>
        private static ProcessSettings _settings = null;

        /* *************************************************
         * This method initialises the Logfile object which 
         * textual logs of program activity.
         ************************************************* */
        public static void InitialiseLog()
        {
            try
            {
                // Only the first call that gets past this check builds the log and initialises the
                // Singleton. Later calls skip all of it.
                if (Log == null)
                {
                    // We need a process settings object.
                    if (_settings == null)
                    {
                        _settings = new ProcessSettings(ProcessType.AdfsAgent);
                    }

                    // Construct the log file name using the format yyyyMMdd
                    DateTime now = DateTime.Now;
                    // The invariant culture keeps the digits and calendar Gregorian on every
                    // server. For example, 28 August 2018 gives FenrirexAdfsAgent-20180828.log.
                    string dateFormatted = now.ToString("yyyyMMdd", CultureInfo.InvariantCulture);
                    string logName = String.Format(LogfileName, dateFormatted);

                    // Create the log object
                    Log = new Logfile(logName, _settings.LoggingFolder, _settings.LoggingEnabled, false);
                    Log.SafeLog = true;

                    Log.AddHeader1("Fenrirex ADFS Agent");
                    Log.AddLineBlank();
                    Log.AddLineBlank();

                    // Initialise the singleton object
                    Singleton.Initialise(_settings);

                    // Write to the Windows Event log to inform administrators of success.
                    EventLog.WriteEntry("Fenrirex ADFS Agent", "Fenrirex ADFS Agent text logging initialised for " + logName + ".", EventLogEntryType.Information, 1843);
                }
            }
            catch (Exception ex)
            {
                // Exceptions are recorded with event id 3846 and not rethrown, so the caller
                // carries on.
                EventLog.WriteEntry("Fenrirex ADFS Agent", String.Format("Unexpected error initialising text logging for Fenrirex ADFS Agent. {0}", ex), EventLogEntryType.Error, 3846);
            }

        }

        /// <summary>
        /// Creates the policy object but does not read the registry. That happens when
        /// InitialiseAsm asks for the manager policy.
        /// </summary>
        public static void InitialisePolicy()
        {
            try
            {
                if (Policy == null)
                {
                    Log.AddText("Creating Policy object.", true);

                    Policy = new AdfsAgentPolicy();
                }
            }
            catch (Exception ex)
            {
                EventLog.WriteEntry("Fenrirex ADFS Agent", String.Format("Unexpected error initialising policy object Fenrirex ADFS Agent. {0}", ex), EventLogEntryType.Error, 3851);
            }
        }

        public static void InitialiseAsm()
        {
            try
            {
                if (AuthenticationServerManager == null) 
                {
                    Log.AddText("Creating Authentication Server Manager object.", true);

                    if (_settings == null)
                    {
                        _settings = new ProcessSettings(ProcessType.AdfsAgent);
                    }

                    // ToAuthenticationServerManagerPolicy triggers the first Load, so this is
                    // where the registry policy is actually read.
                    AuthenticationServerManager = new AuthenticationServerManager(Policy.ToAuthenticationServerManagerPolicy(), new DomainControllerManager(_settings));
                }
            }
            catch(Exception ex)
            {
                // Failures are recorded with event id 3852. The field stays null, so a later call
                // tries again.
                EventLog.WriteEntry("Fenrirex ADFS Agent", String.Format("Unexpected error initialising Authentication Server Manager. {0}", ex), EventLogEntryType.Error, 3852);
            }
        }

        /// <summary>
        /// The resource name is the assembly's simple name, a dot, and then filename. For example,
        /// assembly "X" with "form.html" looks up "X.form.html".
        /// </summary>
        public static string GetEmbeddedResource(string filename)
        {
            Assembly myAssembly = Assembly.GetExecutingAssembly();
            string resourceName = string.Format(@"{0}.{1}", myAssembly.GetName().Name, filename);

            using (Stream stream = myAssembly.GetManifestResourceStream(resourceName))
            {
                using (StreamReader reader = new StreamReader(stream))
                {
                    return reader.ReadToEnd();
                }
            }
        }

        /// <summary>
        /// Unlike GetEmbeddedResource, this takes the full manifest resource name. It returns the
        /// resource's raw bytes encoded as Base64.
        /// </summary>
        public static string GetBase64Resource(string name)
        {
            using (Stream stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(name))
            {
                using (MemoryStream ms = new MemoryStream())
                {
                    stream.CopyTo(ms);
                    return Convert.ToBase64String(ms.ToArray());
                }
            }
        }

        /// <summary>
        /// Returns the inner text of the second top-level node. For "&lt;?xml
        /// version='1.0'?&gt;&lt;r&gt;5&lt;/r&gt;", the declaration is node 0, so the result is
        /// "5".
        /// </summary>
        public static string ConvertFromXmlChildNode(string responseFromUrl)
        {
            XmlDocument response = new XmlDocument();
            try
            {
                response.LoadXml(responseFromUrl);
                return response.ChildNodes[1].InnerText;
            } catch 
            { 
            }

            // Reached when parsing fails or there is no second node. The input comes back
            // unchanged.
            return responseFromUrl;
        }

        /// <summary>
        /// Produces one line per exception message, from the outermost exception inward through
        /// every InnerException.
        /// </summary>
        public static string GetNestedExceptionMessage(Exception ex)
        {
            Exception innerex = ex;
            StringBuilder sb = new StringBuilder();

            sb.AppendLine(ex.Message);

            while (innerex.InnerException != null)
            {
                sb.AppendLine(innerex.InnerException.Message);
                innerex = innerex.InnerException;
            }

            return sb.ToString();

        }

    }

}
