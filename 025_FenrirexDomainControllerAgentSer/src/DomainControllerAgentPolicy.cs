using System.Diagnostics;
using System.Text;
using Fenrirex.Core;
using Microsoft.Win32;

namespace Fenrirex.DomainControllerAgent.Service;

/// <summary>
/// The domain-controller agent's group policy, read from the registry policy key. Each value is
/// read on its own, so a missing or malformed value falls back to its default without affecting
/// the others.
/// </summary>
public class DomainControllerAgentPolicy
{
    private const string PolicyRegistryKeyPath = @"HKEY_LOCAL_MACHINE\SOFTWARE\Policies\Fenrirex\Domain Controller Agent";

    private readonly Logfile _log;
    private bool _loaded;

    /// <summary>True stops the pipe channel's checks: every password change is accepted as it is.</summary>
    public bool DisableDomainControllerAgent;

    public string[] FenrirexServerNames;
    public int FenrirexServerPort;
    public TimeSpan FenrirexServerRefreshTime;
    public TimeSpan FenrirexServerAccessTimeout;

    public DomainControllerAgentPolicy(Logfile log)
    {
        _log = log;
    }

    public void Load()
    {
        _log.AddHeader1("DomainControllerAgentPolicy.Load");
        var registry = new Registry(PolicyRegistryKeyPath);

        DisableDomainControllerAgent = Read(registry, "DisableDomainControllerAgent", RegistryValueKind.DWord, 0, Convert.ToBoolean);
        FenrirexServerRefreshTime = TimeSpan.FromMinutes(Math.Min(Read(registry, "FenrirexServerRefreshTime", RegistryValueKind.DWord, 60, Convert.ToInt32), 1440));
        FenrirexServerAccessTimeout = TimeSpan.FromSeconds(Math.Min(Read(registry, "FenrirexServerAccessTimeout", RegistryValueKind.DWord, 5, Convert.ToInt32), 20));
        FenrirexServerPort = Read(registry, "FenrirexServerPort", RegistryValueKind.String, "14443", Convert.ToInt32);

        // Comma separated names; blanks, repeats and invalid DNS names are dropped, and an empty
        // list becomes null so that the server manager finds the servers in the directory.
        var names = Read(registry, "FenrirexServerNames", RegistryValueKind.String, string.Empty, Convert.ToString)
            .Split(',').Select(name => name.Trim()).Where(name => name.Length > 0 && Common.IsValidDnsName(name)).Distinct().ToArray();
        FenrirexServerNames = names.Length > 0 ? names : null;
        _log.AddText("Policy                 FenrirexServerNames: " + (FenrirexServerNames == null ? "Nothing" : string.Join(",", FenrirexServerNames)), true, [nameof(Load)]);

        _loaded = true;

        var sb = new StringBuilder();
        sb.AppendLine("DisableDomainControllerAgent: " + DisableDomainControllerAgent);
        sb.AppendLine("FenrirexServerNames: " + (FenrirexServerNames == null ? "" : string.Join(",", FenrirexServerNames)));
        sb.AppendLine("FenrirexServerPort: " + FenrirexServerPort);
        sb.AppendLine("FenrirexServerRefreshTime: " + FenrirexServerRefreshTime);
        sb.AppendLine("FenrirexServerAccessTimeout: " + FenrirexServerAccessTimeout);
        EventLog.WriteEntry(EventLogs.FenrirexDCAService, "Domain Controller Agent settings loaded." + Environment.NewLine + sb, EventLogEntryType.Information, 1414);
        _log.AddLineBlank();
    }

    public AuthenticationServerManagerPolicy ToAuthenticationServerManagerPolicy()
    {
        _log.AddHeader1("ToAuthenticationServerManagerPolicy");
        if (!_loaded)
        {
            Load();
        }

        return new AuthenticationServerManagerPolicy(_log)
        {
            FenrirexServerNames = FenrirexServerNames,
            FenrirexServerPort = FenrirexServerPort,
            FenrirexServerRefreshTime = FenrirexServerRefreshTime,
            FenrirexServerAccessTimeout = FenrirexServerAccessTimeout,
            // Fixed values that cannot be set through policy.
            DomainAccessTimeout = TimeSpan.FromSeconds(10),
            ExternalAccessServerAddress = string.Empty
        };
    }

    private T Read<T>(Registry registry, string name, RegistryValueKind kind, object defaultValue, Func<object, T> convert)
    {
        T value;
        try
        {
            value = convert(registry.GetValue(name, kind, defaultValue));
        }
        catch (Exception)
        {
            value = convert(defaultValue);
        }

        _log.AddText($"Policy                 {name}: {value}", true, [nameof(Load)]);
        return value;
    }
}
