// Stand-in for System.Management (Windows Management Instrumentation), which Mono lacks at query
// time. Written from its callers (005_InventoryDllTest's InventoryInfo_* classes), with only the
// members they use: ManagementScope(), ObjectQuery(string), ManagementObjectSearcher(scope, query)
// .Get(), ManagementObjectCollection.Count and enumeration, ManagementObject[propertyName].
//
// What it does: a query "select * from <Class>" is answered from the WMI instances described in
// the file that the environment variable WMI_INSTANCES_FILE names, written as WMI writes instances
// in its CIM-XML form:
//   <INSTANCES>
//     <INSTANCE CLASSNAME="Win32_VideoController">
//       <PROPERTY NAME="Name" TYPE="string"><VALUE>Adapter A</VALUE></PROPERTY>
//       <PROPERTY NAME="Availability" TYPE="uint16"><VALUE>3</VALUE></PROPERTY>
//     </INSTANCE>
//   </INSTANCES>
// Each value comes back boxed as WMI's own type for its CIM TYPE: uint16 -> ushort, uint32 -> uint,
// boolean -> bool, string and datetime (DMTF) -> text; the inventory's classes use no other. A
// property without VALUE, or one the instance does not list, reads as null. Class names match case-insensitively, as in WMI. Without the
// setting, or with no instance of the class, a query finds nothing.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text.RegularExpressions;
using System.Xml;

namespace System.Management
{
    public class ManagementScope
    {
    }

    public class ObjectQuery
    {
        public ObjectQuery(string queryString)
        {
            QueryString = queryString;
        }

        public string QueryString { get; }
    }

    public class ManagementObject
    {
        private readonly Dictionary<string, object> _properties = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        internal ManagementObject(XmlElement instance)
        {
            foreach (XmlElement p in instance.SelectNodes("PROPERTY"))
            {
                XmlNode value = p.SelectSingleNode("VALUE");
                _properties[p.GetAttribute("NAME")] = value == null ? null : CimValue(p.GetAttribute("TYPE"), value.InnerText);
            }
        }

        public object this[string propertyName]
        {
            get
            {
                object value;
                return _properties.TryGetValue(propertyName, out value) ? value : null;
            }
        }

        private static object CimValue(string cimType, string text)
        {
            CultureInfo inv = CultureInfo.InvariantCulture;
            switch (cimType.ToLowerInvariant())
            {
                case "boolean": return bool.Parse(text);
                case "uint16": return ushort.Parse(text, inv);
                case "uint32": return uint.Parse(text, inv);
                case "string":
                case "datetime": return text;
                default: throw new FormatException("Unknown CIM type '" + cimType + "'");
            }
        }
    }

    public class ManagementObjectCollection : IEnumerable
    {
        private readonly List<ManagementObject> _objects;

        internal ManagementObjectCollection(List<ManagementObject> objects)
        {
            _objects = objects;
        }

        public int Count
        {
            get { return _objects.Count; }
        }

        public IEnumerator GetEnumerator()
        {
            return _objects.GetEnumerator();
        }
    }

    public class ManagementObjectSearcher
    {
        private static readonly Regex Select = new Regex(@"^\s*select\s+\*\s+from\s+(\w+)\s*$", RegexOptions.IgnoreCase);
        private readonly ObjectQuery _query;

        public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query)
        {
            _query = query;
        }

        public ManagementObjectCollection Get()
        {
            Match m = Select.Match(_query.QueryString);
            if (!m.Success)
                throw new ArgumentException("Unsupported query: " + _query.QueryString);
            List<ManagementObject> found = new List<ManagementObject>();
            string file = Environment.GetEnvironmentVariable("WMI_INSTANCES_FILE");
            if (!string.IsNullOrEmpty(file))
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(file);
                foreach (XmlElement instance in doc.SelectNodes("/INSTANCES/INSTANCE"))
                    if (string.Equals(instance.GetAttribute("CLASSNAME"), m.Groups[1].Value, StringComparison.OrdinalIgnoreCase))
                        found.Add(new ManagementObject(instance));
            }
            return new ManagementObjectCollection(found);
        }
    }
}
