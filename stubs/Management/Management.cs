// Stand-in for Windows' WMI (System.Management), which Mono does not implement. It answers
// queries on Win32_PnPEntity, whose instances' names are read from the text file that the
// environment variable PNP_ENTITIES names, one Name a line.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace System.Management
{
    public class ManagementObjectSearcher
    {
        private readonly string query;

        /// <summary>
        /// The scope is ignored in this stub, unlike System.Management, which queries the WMI
        /// namespace it names.
        /// </summary>
        public ManagementObjectSearcher(string scope, string query)
        {
            this.query = query;
        }

        public ManagementObjectCollection Get()
        {
            var m = Regex.Match(query, @"^\s*SELECT\s+\*\s+FROM\s+(\w+)\s+WHERE\s+Name\s+LIKE\s+'(.*)'\s*$", RegexOptions.IgnoreCase);
            // Only SELECT * FROM class WHERE Name LIKE '...' is accepted here, while WMI takes
            // general WQL.
            if (!m.Success)
                throw new ArgumentException("Unsupported query: " + query);
            var file = Environment.GetEnvironmentVariable("PNP_ENTITIES");
            var names = !m.Groups[1].Value.Equals("Win32_PnPEntity", StringComparison.OrdinalIgnoreCase)
                || string.IsNullOrEmpty(file) || !File.Exists(file) ? new string[0] : File.ReadAllLines(file);
            var like = Like(m.Groups[2].Value);
            return new ManagementObjectCollection(names.Where(n => n.Length > 0 && like.IsMatch(n))
                .Select(n => new ManagementObject(n)).ToList());
        }

        // WQL's LIKE: % is any run of characters, _ one character; it ignores case.
        private static Regex Like(string pattern)
        {
            var body = string.Concat(pattern.Select(c => c == '%' ? ".*" : c == '_' ? "." : Regex.Escape(c.ToString())));
            return new Regex("^" + body + "$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        }
    }

    public class ManagementObjectCollection : IEnumerable
    {
        private readonly List<ManagementObject> items;

        internal ManagementObjectCollection(List<ManagementObject> items)
        {
            this.items = items;
        }

        public int Count => items.Count;

        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class ManagementObject
    {
        internal ManagementObject(string name)
        {
            Properties = new PropertyDataCollection(new Dictionary<string, object> { { "Name", name } });
        }

        public PropertyDataCollection Properties { get; }
    }

    public class PropertyDataCollection
    {
        private readonly Dictionary<string, object> values;

        internal PropertyDataCollection(Dictionary<string, object> values)
        {
            this.values = values;
        }

        public PropertyData this[string propertyName] => new PropertyData(values[propertyName]);
    }

    public class PropertyData
    {
        internal PropertyData(object value)
        {
            Value = value;
        }

        public object Value { get; }
    }
}
