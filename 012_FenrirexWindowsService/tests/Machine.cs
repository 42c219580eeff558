using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using Fenrirex.Core;
using Xunit;

namespace Fenrirex.WindowsService.Tests
{
    /// <summary>
    /// Every test class is in this collection, so the tests run one at a time, and its fixture
    /// points Mono's machine registry at a run folder of this test project, does the installer's
    /// part there as the service's start does (tools/install.sh: the program folder with the alert
    /// templates and the portals' Web.config), and sets up the directory that tools/directory.sh
    /// runs where nothing has yet.
    /// </summary>
    [CollectionDefinition("Machine")]
    public class MachineCollection : ICollectionFixture<MachineRegistry>
    {
    }

    public class MachineRegistry
    {
        internal const string Domain = "fenrirex.test";
        internal static readonly string Run = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "run");

        public MachineRegistry()
        {
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Run, "registry"));
            Script("tools/install.sh");
            Fenrirex.Tests.DirectorySetUp.SetUp(Domain);
        }

        /// <summary>Runs a script of the checkout with this project's run folder, as its README command does.</summary>
        internal static void Script(string path)
        {
            var start = new ProcessStartInfo("bash", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../..", path)) { UseShellExecute = false };
            start.EnvironmentVariables["FENRIREX_RUN"] = Run;
            using (Process script = Process.Start(start))
            {
                script.WaitForExit();
                Assert.Equal(0, script.ExitCode);
            }
        }

        /// <summary>The messages of the Application log's entries with this id since the time, newest first.</summary>
        internal static List<string> Events(long id, DateTime since)
        {
            List<string> messages = new List<string>();
            using (System.Diagnostics.EventLog log = new System.Diagnostics.EventLog("Application"))
            {
                for (int i = log.Entries.Count - 1; i >= 0 && log.Entries[i].TimeGenerated >= since; i--)
                {
                    if (log.Entries[i].InstanceId == id) messages.Add(log.Entries[i].Message);
                }
            }
            return messages;
        }
    }

    /// <summary>
    /// The service as mono-service runs it: started, with its pipe host open once the background
    /// initialisation is done; Dispose stops it.
    /// </summary>
    internal sealed class RunningService : Service
    {
        internal const string Pipes = "/Fenrirex/Service/";

        internal RunningService()
        {
            OnStart(new string[0]);
            for (int i = 0; i < 300 && !File.Exists(Pipes + "CmsEventsChannel"); i++)
            {
                Thread.Sleep(100);
            }
        }

        protected override void Dispose(bool disposing)
        {
            OnStop();
            base.Dispose(disposing);
        }
    }
}
