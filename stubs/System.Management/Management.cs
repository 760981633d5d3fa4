// Stand-in for System.Management (WMI), whose classes throw under Mono. It answers the WMI classes
// that 003_SynoLin queries from a plain text file named by the environment variable WMI_DATA_FILE
// (UTF-8). Each instance starts with a line "[ClassName]", followed by "Property=value" lines:
//   [Win32_PnPEntity]             Name
//   [Win32_Printer]               Name, PortName
//   [Win32_TCPIPPrinterPort]      Name, HostAddress, PortNumber
// Values are strings. Without the file every class has no instances. Only the members 003 calls.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace System.Management
{
    public class ManagementObject : IDisposable
    {
        readonly Dictionary<string, object> _properties = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        internal ManagementObject(string className)
        {
            ClassName = className;
        }

        internal string ClassName { get; }

        /// <summary>The property's value, or null when the instance has none.</summary>
        public object this[string propertyName]
        {
            get { return _properties.TryGetValue(propertyName, out object value) ? value : null; }
            internal set { _properties[propertyName] = value; }
        }

        public object GetPropertyValue(string propertyName)
        {
            return this[propertyName];
        }

        public void Dispose()
        {
        }

        /// <summary>Every instance of the class in the WMI_DATA_FILE file, in file order.</summary>
        internal static ManagementObjectCollection Instances(string className)
        {
            List<ManagementObject> found = new List<ManagementObject>();
            string path = Environment.GetEnvironmentVariable("WMI_DATA_FILE");
            if (string.IsNullOrEmpty(path) || !File.Exists(path)) return new ManagementObjectCollection(found);
            ManagementObject current = null;
            foreach (string raw in File.ReadAllLines(path, Encoding.UTF8))
            {
                string line = raw.Trim();
                int equals = line.IndexOf('=');
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    current = new ManagementObject(line.Substring(1, line.Length - 2).Trim());
                    if (string.Equals(current.ClassName, className, StringComparison.OrdinalIgnoreCase)) found.Add(current);
                }
                else if (current != null && equals > 0)
                {
                    current[line.Substring(0, equals).Trim()] = line.Substring(equals + 1).Trim();
                }
            }
            return new ManagementObjectCollection(found);
        }
    }

    public class ManagementObjectCollection : IEnumerable, IDisposable
    {
        readonly List<ManagementObject> _objects;

        internal ManagementObjectCollection(List<ManagementObject> objects)
        {
            _objects = objects;
        }

        public IEnumerator GetEnumerator()
        {
            return _objects.GetEnumerator();
        }

        public void Dispose()
        {
        }
    }

    public class ManagementClass : IDisposable
    {
        readonly string _className;

        public ManagementClass(string path)
        {
            _className = path;
        }

        public ManagementObjectCollection GetInstances()
        {
            return ManagementObject.Instances(_className);
        }

        public void Dispose()
        {
        }
    }

    /// <summary>Answers "SELECT * FROM ClassName" queries.</summary>
    public class ManagementObjectSearcher
    {
        readonly string _className;

        public ManagementObjectSearcher(string queryString)
        {
            string[] words = queryString.Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
            int from = Array.FindIndex(words, w => w.Equals("from", StringComparison.OrdinalIgnoreCase));
            if (from < 0 || from + 1 >= words.Length) throw new ArgumentException("Unsupported query: " + queryString);
            _className = words[from + 1];
        }

        public ManagementObjectCollection Get()
        {
            return ManagementObject.Instances(_className);
        }
    }
}
