/*
 * Acts either as a command-line installer or as the service host. With exactly one argument it
 * uses CliWrap to drive the Windows sc tool, either to create, describe and start the service or
 * to stop and delete it, and then exits. With any other argument count it registers the event log
 * sources and runs a generic host that hosts Service as a Windows service under ServiceName. The
 * sc steps run in sequence, and each is awaited before the next begins.
 */
using System.Diagnostics;
using Fenrirex.Core;
using CliWrap;
using CliWrap.Buffered;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;

namespace Fenrirex.DomainControllerAgent.Service;

internal class Program
{
    /// <summary>
    /// Must match the name given to AddWindowsService below and to every sc call, because sc
    /// addresses the service by this key.
    /// </summary>
    private const string ServiceName = "FenrirexDCA";
    private const string DisplayName = "BrataTix Domain Controller Agent";

    private const string Description = "This service manages AD Password policy and password resets within the Domain for use with Fenrirex. " +
                                       "If this service is disabled or stopped password resets and password-less logons may fail.";

    
    private static async Task Main(string[] args)
    {
        // One argument selects installer mode; an argument other than /Install or /Uninstall falls
        // through to the return and does nothing.
        if (args.Length == 1)
        {
            // The binPath given to sc is the service executable in this assembly's base directory,
            // so the installer registers the copy it was run from.
            var executablePath = Path.Combine(AppContext.BaseDirectory, "DomainControllerAgentService.exe");
            if (args[0] == "/Install")
            {
                Console.WriteLine($"Attempting to install service at {executablePath}");
                // CliWrap's default validation throws on a non-zero sc exit code, so a failed
                // create also prevents the description and start steps from running.
                await Cli.Wrap("sc")
                    .WithArguments(["create", ServiceName, $"binPath={executablePath}", "start=auto", $"displayname={DisplayName}"])
                    .ExecuteAsync();
                Console.WriteLine("Attempting to set the DisplayName");
                await Cli.Wrap("sc")
                    .WithArguments(["description", ServiceName, Description])
                    .ExecuteAsync();
                Console.WriteLine($"Attempting to start service at {executablePath}");
                await Cli.Wrap("sc")
                    .WithArguments(["start", ServiceName])
                    .ExecuteAsync();
                Console.WriteLine("Done.");
            }
            else if (args[0] == "/Uninstall")
            {
                Console.WriteLine($"Attempting to stop service at {executablePath}");
                // Only a running service is stopped, so uninstalling a stopped service goes
                // straight on to sc delete.
                await StopService();
                Console.WriteLine($"Attempting to delete service at {executablePath}");
                await Cli.Wrap("sc")
                    .WithArguments(["delete", ServiceName])
                    .ExecuteAsync();
                Console.WriteLine("Done.");
            }

            return;
        }

        // Create event log sources
        if (!EventLog.SourceExists(EventLogs.FenrirexDCAService))
        {
            // Registering a source needs administrative rights and happens only when the source is
            // missing, so later starts skip it; all four sources write to the Application log.
            EventLog.CreateEventSource(EventLogs.FenrirexDCAService, "Application");
        }

        if (!EventLog.SourceExists(EventLogs.FenrirexAD))
        {
            EventLog.CreateEventSource(EventLogs.FenrirexAD, "Application");
        }

        if (!EventLog.SourceExists(EventLogs.FenrirexCore))
        {
            EventLog.CreateEventSource(EventLogs.FenrirexCore, "Application");
        }

        if (!EventLog.SourceExists(EventLogs.FenrirexPasswordSecurity))
        {
            EventLog.CreateEventSource(EventLogs.FenrirexPasswordSecurity, "Application");
        }

        // Without arguments the process becomes the service: the host ties Windows service
        // lifetime to ServiceName and runs Service, and Run blocks until the service is stopped.
        var builder = Host.CreateApplicationBuilder(args);

        builder.Services.AddWindowsService(options => { options.ServiceName = ServiceName; });

        builder.Services.AddHostedService<Service>();

        var host = builder.Build();
        host.Run();
    }

    /// <summary>
    /// Stops the service only if sc reports it as running, so uninstalling an already stopped
    /// service does not fail on sc stop.
    /// </summary>
    private static async Task StopService()
    {
        // sc query, not WMI's Win32_Service, which Mono lacks; a service that does not exist
        // fails the query and is not running.
        var query = await Cli.Wrap("sc").WithArguments(["query", ServiceName]).WithValidation(CommandResultValidation.None).ExecuteBufferedAsync();
        // A plain text match on the sc query output; any other state, including a missing service,
        // skips sc stop.
        if (query.StandardOutput.Contains("RUNNING"))
        {
            await Cli.Wrap("sc")
                .WithArguments(["stop", ServiceName])
                .ExecuteAsync();
        }
    }
}
