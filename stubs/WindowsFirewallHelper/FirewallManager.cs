// Stand-in for WindowsFirewallHelper (the managed library over the Windows Firewall, which NuGet
// does not serve here) and for the Windows Firewall itself: the members Core's Firewall helper
// calls. The firewall's rules are kept in $FENRIREX_RUN/firewall.rules, a rule a line of
// tab-separated Name=value fields (RemoteAddresses comma-separated), read at each use and written
// at each change; nothing filters traffic by them.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using WindowsFirewallHelper.Addresses;
using WindowsFirewallHelper.FirewallRules;

namespace WindowsFirewallHelper
{
    public enum FirewallAction { Block = 0, Allow = 1 }

    public enum FirewallDirection { Inbound = 1, Outbound = 2 }

    public enum FirewallPortType { Specific = 0, RPCDynamicPorts = 2, RPCEndpointMapper = 3 }

    [Flags]
    public enum FirewallProfiles { Domain = 1, Private = 2, Public = 4 }

    /// <summary>An IP protocol by its number (TCP 6, UDP 17).</summary>
    public class FirewallProtocol
    {
        public FirewallProtocol(byte number) => Number = number;

        public byte Number { get; }

        public override string ToString() => Number.ToString();
    }

    public interface IAddress { }

    public interface IFirewallRule
    {
        string Name { get; set; }
        string ApplicationName { get; set; }
        string ServiceName { get; set; }
        FirewallDirection Direction { get; set; }
        FirewallProtocol Protocol { get; set; }
        FirewallPortType LocalPortType { get; set; }
        IAddress[] RemoteAddresses { get; set; }
    }

    public class FirewallManager
    {
        public static FirewallManager Instance { get; } = new FirewallManager();

        public ICollection<IFirewallRule> Rules { get; } = new RuleFile();

        public IFirewallRule CreatePortRule(string name, FirewallAction action, ushort port) =>
            new FirewallWASRule { Name = name, Action = action, LocalPorts = port.ToString() };

        public IFirewallRule CreateApplicationRule(string name, FirewallAction action, string application) =>
            new FirewallWASRule { Name = name, Action = action, ApplicationName = application };
    }

    /// <summary>The rules file: enumerating reads it afresh, so rules may be removed while going through them.</summary>
    class RuleFile : ICollection<IFirewallRule>
    {
        /// <summary>
        /// If FENRIREX_RUN is not set, Path.Combine gets null and throws ArgumentNullException, so
        /// every member of this collection needs that variable; the library itself reads the
        /// system's firewall and needs no such variable.
        /// </summary>
        static string FilePath => Path.Combine(Environment.GetEnvironmentVariable("FENRIREX_RUN"), "firewall.rules");

        static List<string> Lines() => File.Exists(FilePath) ? File.ReadAllLines(FilePath).ToList() : new List<string>();

        public int Count => Lines().Count;

        public bool IsReadOnly => false;

        public void Add(IFirewallRule rule) => File.AppendAllLines(FilePath, new[] { rule.ToString() });

        public bool Remove(IFirewallRule rule)
        {
            List<string> lines = Lines();
            if (!lines.Remove(rule.ToString())) return false;
            File.WriteAllLines(FilePath, lines);
            return true;
        }

        public void Clear() => File.WriteAllLines(FilePath, new string[0]);

        public bool Contains(IFirewallRule rule) => Lines().Contains(rule.ToString());

        public void CopyTo(IFirewallRule[] array, int index) => this.ToList().CopyTo(array, index);

        /// <summary>
        /// Each enumeration parses the file anew, so each rule it yields is a fresh, detached
        /// object. Changing a property on it does not reach the file, unlike the library, whose
        /// rule objects write their changes to the firewall. Here a change only shows once the old
        /// rule's line is removed and the changed rule added.
        /// </summary>
        public IEnumerator<IFirewallRule> GetEnumerator() => Lines().Select(FirewallWASRule.Parse).GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

namespace WindowsFirewallHelper.Addresses
{
    public class SingleIP : IAddress
    {
        readonly IPAddress _address;

        public SingleIP(IPAddress address) => _address = address;

        public override string ToString() => _address.ToString();
    }
}

namespace WindowsFirewallHelper.FirewallRules
{
    /// <summary>A rule of the firewall with advanced security; a line of the rules file.</summary>
    public class FirewallWASRule : IFirewallRule
    {
        public string Name { get; set; }
        public FirewallAction Action { get; set; }
        public FirewallDirection Direction { get; set; } = FirewallDirection.Inbound;
        public FirewallProtocol Protocol { get; set; } = new FirewallProtocol(6);
        public FirewallPortType LocalPortType { get; set; }
        public string LocalPorts { get; set; } = "";
        public string ServiceName { get; set; } = "";
        public string ApplicationName { get; set; } = "";
        public IAddress[] RemoteAddresses { get; set; } = new IAddress[0];
        public FirewallProfiles Profiles { get; set; } = FirewallProfiles.Domain | FirewallProfiles.Private | FirewallProfiles.Public;
        public bool IsEnable { get; set; }
        public string Grouping { get; set; } = "";
        public string Description { get; set; } = "";

        public override string ToString() => string.Join("\t", Fields().Select(field => field.Key + "=" + field.Value));

        IEnumerable<KeyValuePair<string, string>> Fields() => new Dictionary<string, string>
        {
            [nameof(Name)] = Name, [nameof(Action)] = Action.ToString(), [nameof(Direction)] = Direction.ToString(),
            [nameof(Protocol)] = Protocol.ToString(), [nameof(LocalPortType)] = LocalPortType.ToString(), [nameof(LocalPorts)] = LocalPorts,
            [nameof(ServiceName)] = ServiceName, [nameof(ApplicationName)] = ApplicationName,
            [nameof(RemoteAddresses)] = string.Join(",", RemoteAddresses.Select(address => address.ToString())),
            [nameof(Profiles)] = ((int)Profiles).ToString(), [nameof(IsEnable)] = IsEnable.ToString(),
            [nameof(Grouping)] = Grouping, [nameof(Description)] = Description,
        };

        internal static IFirewallRule Parse(string line)
        {
            Dictionary<string, string> fields = line.Split('\t').Select(field => field.Split(new[] { '=' }, 2)).ToDictionary(pair => pair[0], pair => pair[1]);
            return new FirewallWASRule
            {
                Name = fields[nameof(Name)], Action = (FirewallAction)Enum.Parse(typeof(FirewallAction), fields[nameof(Action)]),
                Direction = (FirewallDirection)Enum.Parse(typeof(FirewallDirection), fields[nameof(Direction)]),
                Protocol = new FirewallProtocol(byte.Parse(fields[nameof(Protocol)])),
                LocalPortType = (FirewallPortType)Enum.Parse(typeof(FirewallPortType), fields[nameof(LocalPortType)]),
                LocalPorts = fields[nameof(LocalPorts)], ServiceName = fields[nameof(ServiceName)], ApplicationName = fields[nameof(ApplicationName)],
                RemoteAddresses = fields[nameof(RemoteAddresses)].Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).Select(address => (IAddress)new SingleIP(IPAddress.Parse(address))).ToArray(),
                Profiles = (FirewallProfiles)int.Parse(fields[nameof(Profiles)]), IsEnable = bool.Parse(fields[nameof(IsEnable)]),
                Grouping = fields[nameof(Grouping)], Description = fields[nameof(Description)],
            };
        }
    }
}
