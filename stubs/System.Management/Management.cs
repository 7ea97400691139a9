// Stand-in for System.Management (the WMI client of the .NET Framework), written for 003_testconnection,
// which tests WMI access to a Windows computer. WMI can't be had here and Mono's System.Management
// implements none of it, so this assembly answers for this machine only, with only the members the
// program calls: the namespaces root\cimv2 (Win32_ComputerSystem, Win32_OperatingSystem) and
// root\default (StdRegProv.GetStringValue, read from the registry that Mono keeps). Any other host
// fails as an unreachable Windows computer does.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using Microsoft.Win32;

namespace System.Management
{
    public class ManagementException : Exception
    {
        public ManagementException(string message) : base(message) { }
    }

    public class ConnectionOptions
    {
        /// <summary>
        /// Timeout and Password are stored but never read in this stub; System.Management uses them
        /// when it connects.
        /// </summary>
        public TimeSpan Timeout { get; set; }
        public string Username { get; set; }
        public string Password { get; set; }
    }

    /// <summary>
    /// This class is empty in this stub, and the argument that takes it is ignored;
    /// System.Management's class carries settings such as a timeout.
    /// </summary>
    public class ObjectGetOptions { }

    public class InvokeMethodOptions { }

    /// <summary>
    /// The searcher stores these options, but Get never reads them here, unlike System.Management,
    /// where they shape the enumeration.
    /// </summary>
    public class EnumerationOptions
    {
        public bool ReturnImmediately { get; set; }
        public bool Rewindable { get; set; } = true;
    }

    public class ManagementPath
    {
        public ManagementPath(string path) { Path = path; }
        public string Path { get; set; }
    }

    public class ManagementScope
    {
        static readonly string[] Namespaces = { @"root\cimv2", @"root\default" };
        readonly string host;
        readonly ConnectionOptions options;

        // path is \\host\namespace, or a namespace on this machine.
        public ManagementScope(string path, ConnectionOptions options)
        {
            this.options = options ?? new ConnectionOptions();
            host = ".";
            Namespace = path ?? @"root\cimv2";
            if (Namespace.StartsWith(@"\\"))
            {
                int cut = Namespace.IndexOf('\\', 2);
                host = cut < 0 ? Namespace.Substring(2) : Namespace.Substring(2, cut - 2);
                Namespace = cut < 0 ? "" : Namespace.Substring(cut + 1);
            }
        }

        internal string Namespace { get; }

        public bool IsConnected { get; private set; }

        public void Connect()
        {
            if (!IsLocal(host))
                throw new COMException("The RPC server is unavailable. (Exception from HRESULT: 0x800706BA)", unchecked((int)0x800706BA));
            if (!string.IsNullOrEmpty(options.Username))
                throw new ManagementException("User credentials cannot be used for local connections ");
            if (!Namespaces.Contains(Namespace, StringComparer.OrdinalIgnoreCase))
                throw new ManagementException("Invalid namespace ");
            IsConnected = true;
        }

        static bool IsLocal(string name)
        {
            if (name == "." || string.Equals(name, "localhost", StringComparison.OrdinalIgnoreCase)
                || string.Equals(name, Environment.MachineName, StringComparison.OrdinalIgnoreCase))
                return true;
            IPAddress[] addresses;
            try { addresses = Dns.GetHostAddresses(name); }
            catch (Exception) { return false; }
            var own = NetworkInterface.GetAllNetworkInterfaces()
                .SelectMany(n => n.GetIPProperties().UnicastAddresses).Select(u => u.Address).ToList();
            return addresses.Any(a => IPAddress.IsLoopback(a) || own.Contains(a));
        }
    }

    public class ManagementBaseObject
    {
        readonly Dictionary<string, object> properties = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        internal ManagementBaseObject(IDictionary<string, object> values)
        {
            foreach (var p in values) properties[p.Key] = p.Value;
        }

        // WMI property names are not case-sensitive; a property the object lacks is "Not found".
        public object this[string propertyName]
        {
            get
            {
                object value;
                if (!properties.TryGetValue(propertyName, out value)) throw new ManagementException("Not found ");
                return value;
            }
            set
            {
                if (!properties.ContainsKey(propertyName)) throw new ManagementException("Not found ");
                properties[propertyName] = value;
            }
        }
    }

    public class ManagementObject : ManagementBaseObject
    {
        internal ManagementObject(IDictionary<string, object> values) : base(values) { }
    }

    public class ManagementObjectCollection : IEnumerable
    {
        readonly List<ManagementObject> items;
        internal ManagementObjectCollection(List<ManagementObject> items) { this.items = items; }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public class ManagementObjectSearcher
    {
        readonly string query;

        public ManagementObjectSearcher(string queryString) { query = queryString; }

        public EnumerationOptions Options { get; set; } = new EnumerationOptions();
        /// <summary>
        /// Scope starts out null here, so Get throws if none is set; a System.Management searcher
        /// built from a query alone uses a default local scope.
        /// </summary>
        public ManagementScope Scope { get; set; }

        // WQL "select <properties|*> from <class>"; each result holds the selected properties.
        public ManagementObjectCollection Get()
        {
            var m = Regex.Match(query ?? "", @"^\s*select\s+(.+?)\s+from\s+(\w+)\s*$", RegexOptions.IgnoreCase);
            if (!m.Success) throw new ManagementException("Invalid query ");
            if (!Scope.IsConnected) Scope.Connect();
            var all = Instance(m.Groups[2].Value);
            var names = m.Groups[1].Value.Split(',').Select(s => s.Trim()).ToArray();
            if (names.Length == 1 && names[0] == "*") names = all.Keys.ToArray();
            var selected = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            foreach (var n in names)
            {
                var key = all.Keys.FirstOrDefault(k => string.Equals(k, n, StringComparison.OrdinalIgnoreCase));
                if (key == null) throw new ManagementException("Invalid query ");
                selected[key] = all[key];
            }
            // A single object is always returned here, whereas System.Management returns every
            // instance the query matches.
            return new ManagementObjectCollection(new List<ManagementObject> { new ManagementObject(selected) });
        }

        Dictionary<string, object> Instance(string className)
        {
            if (string.Equals(Scope.Namespace, @"root\cimv2", StringComparison.OrdinalIgnoreCase))
            {
                if (string.Equals(className, "Win32_ComputerSystem", StringComparison.OrdinalIgnoreCase))
                    return new Dictionary<string, object> { { "Name", Environment.MachineName } };
                if (string.Equals(className, "Win32_OperatingSystem", StringComparison.OrdinalIgnoreCase))
                    return new Dictionary<string, object> { { "Caption", OsName() }, { "CSDVersion", null } };
            }
            throw new ManagementException("Invalid class ");
        }

        // The system's name as /etc/os-release gives it (PRETTY_NAME, else NAME).
        static string OsName()
        {
            foreach (var file in new[] { "/etc/os-release", "/usr/lib/os-release" })
            {
                if (!File.Exists(file)) continue;
                var fields = File.ReadAllLines(file).Where(l => l.Contains("="))
                    .ToDictionary(l => l.Substring(0, l.IndexOf('=')), l => l.Substring(l.IndexOf('=') + 1).Trim('"', '\''));
                string name;
                if (fields.TryGetValue("PRETTY_NAME", out name) || fields.TryGetValue("NAME", out name)) return name;
            }
            return Environment.OSVersion.ToString();
        }
    }

    public class ManagementClass : ManagementObject
    {
        readonly ManagementScope scope;
        readonly string className;

        public ManagementClass(ManagementScope scope, ManagementPath path, ObjectGetOptions options)
            : base(new Dictionary<string, object>())
        {
            this.scope = scope;
            className = path.Path;
        }

        public ManagementBaseObject GetMethodParameters(string methodName)
        {
            CheckMethod(methodName);
            return new ManagementBaseObject(new Dictionary<string, object>
                { { "hDefKey", 0x80000002u }, { "sSubKeyName", null }, { "sValueName", null } });
        }

        // StdRegProv.GetStringValue: sValue is the string value, or Nothing with ReturnValue 2
        // (ERROR_FILE_NOT_FOUND) when the key or value is not there.
        public ManagementBaseObject InvokeMethod(string methodName, ManagementBaseObject inParameters, InvokeMethodOptions options)
        {
            CheckMethod(methodName);
            // hDefKey 0x80000002 (HKEY_LOCAL_MACHINE), the only hive the program asks for.
            if (unchecked((uint)Convert.ToInt64(inParameters["hDefKey"])) != 0x80000002)
                throw new ManagementException("Invalid parameter ");
            string value = null;
            using (var key = Registry.LocalMachine.OpenSubKey((string)inParameters["sSubKeyName"] ?? ""))
                if (key != null)
                {
                    // Value names are not case-sensitive in Windows' registry, but are in Mono's.
                    var name = (string)inParameters["sValueName"] ?? "";
                    name = key.GetValueNames().FirstOrDefault(n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase)) ?? name;
                    value = key.GetValue(name) as string;
                }
            return new ManagementBaseObject(new Dictionary<string, object>
                { { "ReturnValue", value == null ? 2u : 0u }, { "sValue", value } });
        }

        void CheckMethod(string methodName)
        {
            if (!scope.IsConnected) scope.Connect();
            if (!string.Equals(className, "StdRegProv", StringComparison.OrdinalIgnoreCase))
                throw new ManagementException("Not found ");
            if (!string.Equals(methodName, "GetStringValue", StringComparison.OrdinalIgnoreCase))
                throw new ManagementException("Method not implemented ");
        }
    }
}
