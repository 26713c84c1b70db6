// Stand-in for the .NET Framework's System.Management (WMI), for building and running the agent under Mono.
// WMI does not exist off Windows and Mono's own System.Management is a shell whose ManagementObjectSearcher
// throws NotImplementedException. This assembly provides only what the agent calls
// (new ManagementObjectSearcher("SELECT SerialNumber FROM Win32_BaseBoard"), Get(), foreach, mo["SerialNumber"])
// and answers that query from this machine: the board serial from DMI, else the systemd machine id.
// Any other class has no instances.

using System.Collections;
using System.Collections.Generic;
using System.IO;

namespace System.Management
{
    public class ManagementObjectSearcher : IDisposable
    {
        private readonly string queryString;

        public ManagementObjectSearcher(string queryString)
        {
            this.queryString = queryString;
        }

        public ManagementObjectCollection Get()
        {
            var objects = new List<ManagementObject>();
            if (queryString.TrimEnd().EndsWith(" FROM Win32_BaseBoard", StringComparison.OrdinalIgnoreCase))
            {
                string serialNumber = ReadTrimmed("/sys/class/dmi/id/board_serial") ?? ReadTrimmed("/etc/machine-id");
                objects.Add(new ManagementObject(new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase) { { "SerialNumber", serialNumber } }));
            }
            return new ManagementObjectCollection(objects);
        }

        public void Dispose()
        {
        }

        // The file's text without surrounding white space; null when unreadable or empty.
        private static string ReadTrimmed(string path)
        {
            try
            {
                string text = File.ReadAllText(path).Trim();
                return text.Length > 0 ? text : null;
            }
            catch (Exception e) when (e is IOException || e is UnauthorizedAccessException)
            {
                return null;
            }
        }
    }

    public class ManagementObjectCollection : IEnumerable, IDisposable
    {
        private readonly List<ManagementObject> objects;

        internal ManagementObjectCollection(List<ManagementObject> objects)
        {
            this.objects = objects;
        }

        public IEnumerator GetEnumerator()
        {
            return objects.GetEnumerator();
        }

        public void Dispose()
        {
        }
    }

    public class ManagementObject
    {
        private readonly Dictionary<string, object> properties;

        internal ManagementObject(Dictionary<string, object> properties)
        {
            this.properties = properties;
        }

        // The property's value; null for a property this machine does not answer.
        public object this[string propertyName]
        {
            get
            {
                object value;
                return properties.TryGetValue(propertyName, out value) ? value : null;
            }
        }
    }
}
