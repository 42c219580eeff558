// Stand-in for WMI (System.Management), which Mono does not implement: answers a query of the form
// "SELECT <properties> FROM <class> [WHERE <property> = '<value>']" from what Linux shows of the
// machine. A class it knows nothing of throws, as WMI does; a property it can't read is missing.
//   Win32_ComputerSystemProduct  IdentifyingNumber  the SMBIOS serial (/sys/class/dmi/id/product_serial)
//   Win32_Processor              (no ProcessorId: Linux does not show the CPUID words it is made of)
//   Win32_LogicalDisk            DeviceID "C:" (the system drive), VolumeSerialNumber from the
//                                installation's id (/etc/machine-id), which a reinstall changes too
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace System.Management
{
    public class ManagementObjectSearcher
    {
        private readonly string _query;

        public ManagementObjectSearcher(string queryString)
        {
            _query = queryString;
        }

        public ManagementObjectCollection Get()
        {
            var query = Regex.Match(_query, @"^\s*SELECT\s+.+?\s+FROM\s+(\w+)(?:\s+WHERE\s+(\w+)\s*=\s*'([^']*)')?\s*$", RegexOptions.IgnoreCase);
            if (!query.Success) throw new ManagementException("Invalid query");
            var objects = Instances(query.Groups[1].Value);
            if (query.Groups[2].Success)
                objects = objects.Where(o => string.Equals(o[query.Groups[2].Value] as string, query.Groups[3].Value, StringComparison.OrdinalIgnoreCase)).ToList();
            return new ManagementObjectCollection(objects);
        }

        private static List<ManagementObject> Instances(string className)
        {
            var properties = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            switch (className.ToLowerInvariant())
            {
                case "win32_computersystemproduct":
                    properties["IdentifyingNumber"] = ReadLine("/sys/class/dmi/id/product_serial");
                    break;
                case "win32_processor":
                    break;
                case "win32_logicaldisk":
                    properties["DeviceID"] = "C:";
                    var machineId = ReadLine("/etc/machine-id");
                    properties["VolumeSerialNumber"] = machineId?.Length >= 8 ? machineId.Substring(0, 8).ToUpperInvariant() : null;
                    break;
                default:
                    throw new ManagementException("Invalid class");
            }
            return new List<ManagementObject> { new ManagementObject(properties) };
        }

        private static string ReadLine(string path)
        {
            try { return File.ReadAllText(path).Trim(); }
            catch (Exception) { return null; }
        }
    }

    public class ManagementObjectCollection : IEnumerable
    {
        private readonly List<ManagementObject> _objects;

        internal ManagementObjectCollection(List<ManagementObject> objects)
        {
            _objects = objects;
        }

        public int Count { get { return _objects.Count; } }

        public IEnumerator GetEnumerator() { return _objects.GetEnumerator(); }
    }

    public class ManagementObject
    {
        private readonly Dictionary<string, object> _properties;

        internal ManagementObject(Dictionary<string, object> properties)
        {
            _properties = properties;
        }

        /// <summary>A property's value; one this machine doesn't show throws, as WMI's "Not found".</summary>
        public object this[string propertyName]
        {
            get
            {
                object value;
                if (_properties.TryGetValue(propertyName, out value) && value != null) return value;
                throw new ManagementException("Not found");
            }
        }
    }

    public class ManagementException : Exception
    {
        public ManagementException(string message) : base(message) { }
    }
}
