// Stand-in for IIS, which can't run here: the metabase reached through ADSI's IIS:// provider
// (System.DirectoryServices) and the WMI namespace root\microsoftiisv2 (System.Management), with
// only the types and members that IISControl calls. One metabase lives in memory for this machine's
// IIS, reached as localhost, 127.0.0.1 or this machine's name; any other server is unreachable.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace System.DirectoryServices
{
    internal class MetabaseNode
    {
        public string Name, SchemaClassName;
        public List<MetabaseNode> Children = new List<MetabaseNode>();
        public Dictionary<string, List<object>> Properties = new Dictionary<string, List<object>>(StringComparer.OrdinalIgnoreCase);

        public MetabaseNode(MetabaseNode parent, string name, string schemaClassName)
        {
            Name = name;
            SchemaClassName = schemaClassName;
            if (parent != null) parent.Children.Add(this);
        }

        public MetabaseNode Child(string name)
        {
            return Children.FirstOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
        }
    }

    internal static class Metabase
    {
        public static readonly MetabaseNode W3SVC = new MetabaseNode(null, "W3SVC", "IIsWebService");

        static Metabase()
        {
            AddSite("1", "Default Web Site", new object[] { ":80:" }, @"C:\inetpub\wwwroot", 2);
        }

        public static MetabaseNode AddSite(string id, string name, object[] bindings, string path, int state)
        {
            MetabaseNode site = new MetabaseNode(W3SVC, id, "IIsWebServer");
            site.Properties["ServerComment"] = new List<object> { name };
            site.Properties["ServerBindings"] = bindings.ToList();
            site.Properties["ServerState"] = new List<object> { state };
            new MetabaseNode(site, "Root", "IIsWebVirtualDir").Properties["path"] = new List<object> { path };
            return site;
        }

        /// <summary>Throws as an unreachable server does unless server names this machine.</summary>
        public static void CheckServer(string server)
        {
            string[] local = { "localhost", "127.0.0.1", Dns.GetHostName(), Environment.MachineName };
            if (!local.Contains(server, StringComparer.OrdinalIgnoreCase))
                throw new COMException("The RPC server is unavailable.", unchecked((int)0x800706BA));
        }
    }

    public class DirectoryEntry : IDisposable
    {
        private readonly string path, username, password;
        private MetabaseNode node;
        private PropertyCollection properties;

        public DirectoryEntry(string path) : this(path, null, null) { }

        /// <summary>
        /// The user name and password are only stored and handed on to parent and child entries;
        /// nothing checks them, whereas ADSI binds to the directory with them.
        /// </summary>
        public DirectoryEntry(string path, string username, string password)
        {
            this.path = path;
            this.username = username;
            this.password = password;
        }

        /// <summary>Finds the entry's node when it is first used; a path that isn't there throws.</summary>
        internal MetabaseNode Node
        {
            get
            {
                if (node != null) return node;
                Match m = Regex.Match(path, "^IIS://([^/]+)/(.+)$", RegexOptions.IgnoreCase);
                if (!m.Success) throw new COMException("Unknown error (0x80005000)", unchecked((int)0x80005000));
                Metabase.CheckServer(m.Groups[1].Value);
                string[] names = m.Groups[2].Value.Split('/');
                MetabaseNode found = names[0].Equals(Metabase.W3SVC.Name, StringComparison.OrdinalIgnoreCase) ? Metabase.W3SVC : null;
                for (int i = 1; i < names.Length && found != null; i++)
                    found = found.Child(names[i]);
                if (found == null) throw new COMException("The system cannot find the path specified.", unchecked((int)0x80070003));
                return node = found;
            }
        }

        public string Name { get { return Node.Name; } }

        public string SchemaClassName { get { return Node.SchemaClassName; } }

        public DirectoryEntry Parent
        {
            get { return new DirectoryEntry(path.Substring(0, path.LastIndexOf('/')), username, password); }
        }

        public DirectoryEntries Children { get { return new DirectoryEntries(this); } }

        internal DirectoryEntry Child(MetabaseNode child)
        {
            return new DirectoryEntry(path + "/" + child.Name, username, password);
        }

        /// <summary>A copy of the stored properties, read when first used.</summary>
        public PropertyCollection Properties
        {
            get { return properties ?? (properties = new PropertyCollection(Node.Properties)); }
        }

        /// <summary>Writes the properties read through this entry back to the metabase.</summary>
        public void CommitChanges()
        {
            if (properties == null) return;
            foreach (KeyValuePair<string, PropertyValueCollection> p in properties.Read)
                Node.Properties[p.Key] = p.Value.Values.ToList();
        }

        /// <summary>Holds no handle: the metabase is in memory.</summary>
        public void Dispose() { }

        /// <summary>CreateNewSite(name, bindings, path) adds a stopped site and returns its id.</summary>
        public object Invoke(string methodName, params object[] args)
        {
            // Only CreateNewSite on the W3SVC node is answered and any other method throws,
            // whereas ADSI's Invoke calls whatever method the object's schema class defines.
            if (Node != Metabase.W3SVC || methodName != "CreateNewSite")
                throw new COMException("Unknown name.", unchecked((int)0x80020006));
            int id = Node.Children.Select(c => int.Parse(c.Name)).DefaultIfEmpty(0).Max() + 1;
            Metabase.AddSite(id.ToString(), (string)args[0], (object[])args[1], (string)args[2], 4);
            return id;
        }
    }

    public class DirectoryEntries : IEnumerable
    {
        private readonly DirectoryEntry parent;

        internal DirectoryEntries(DirectoryEntry parent)
        {
            this.parent = parent;
        }

        public IEnumerator GetEnumerator()
        {
            return parent.Node.Children.ToList().Select(parent.Child).GetEnumerator();
        }

        /// <summary>Deletes the entry from the metabase at once.</summary>
        public void Remove(DirectoryEntry entry)
        {
            if (!parent.Node.Children.Remove(entry.Node))
                throw new COMException("The system cannot find the path specified.", unchecked((int)0x80070003));
        }
    }

    public class PropertyCollection
    {
        private readonly Dictionary<string, List<object>> stored;
        internal readonly Dictionary<string, PropertyValueCollection> Read = new Dictionary<string, PropertyValueCollection>(StringComparer.OrdinalIgnoreCase);

        internal PropertyCollection(Dictionary<string, List<object>> stored)
        {
            this.stored = stored.ToDictionary(p => p.Key, p => p.Value.ToList(), StringComparer.OrdinalIgnoreCase);
        }

        public PropertyValueCollection this[string propertyName]
        {
            get
            {
                PropertyValueCollection values;
                if (!Read.TryGetValue(propertyName, out values))
                {
                    List<object> copy;
                    Read[propertyName] = values = new PropertyValueCollection(stored.TryGetValue(propertyName, out copy) ? copy : new List<object>());
                }
                return values;
            }
        }
    }

    public class PropertyValueCollection : IEnumerable
    {
        internal List<object> Values;

        internal PropertyValueCollection(List<object> values)
        {
            Values = values;
        }

        /// <summary>Null when empty, the value itself when single, else an array of the values.</summary>
        public object Value
        {
            get { return Values.Count == 0 ? null : Values.Count == 1 ? Values[0] : Values.ToArray(); }
            set { Values = value == null ? new List<object>() : value is object[] ? ((object[])value).ToList() : new List<object> { value }; }
        }

        public int Count { get { return Values.Count; } }

        public int Add(object value)
        {
            Values.Add(value);
            return Values.Count - 1;
        }

        public void Remove(object value)
        {
            Values.Remove(value);
        }

        public void CopyTo(object[] array, int index)
        {
            Values.CopyTo(array, index);
        }

        public IEnumerator GetEnumerator()
        {
            return Values.GetEnumerator();
        }
    }
}

namespace System.Management
{
    using System.DirectoryServices;

    public enum ImpersonationLevel
    {
        Impersonate = 3,
    }

    public class ConnectionOptions
    {
        public string Username { get; set; }
        public string Password { get; set; }
        public ImpersonationLevel Impersonation { get; set; }
    }

    public class ManagementScope
    {
        private readonly string path;

        /// <summary>
        /// The connection options are ignored, so user name, password and impersonation have no
        /// effect, unlike System.Management, which connects with them.
        /// </summary>
        public ManagementScope(string path, ConnectionOptions options)
        {
            this.path = path;
        }

        public bool IsConnected { get; private set; }

        /// <summary>Connects to \\server\root\microsoftiisv2 on this machine; other namespaces fail.</summary>
        public void Connect()
        {
            Match m = Regex.Match(path, @"^\\\\([^\\]+)\\(.+)$");
            Metabase.CheckServer(m.Groups[1].Value);
            if (!m.Groups[2].Value.Equals(@"root\microsoftiisv2", StringComparison.OrdinalIgnoreCase))
                throw new COMException("Invalid namespace", unchecked((int)0x8004100E));
            IsConnected = true;
        }
    }

    public class SelectQuery
    {
        internal readonly string QueryString;

        public SelectQuery(string queryString)
        {
            QueryString = queryString;
        }
    }

    public class ManagementObjectSearcher : IDisposable
    {
        private readonly SelectQuery query;

        /// <summary>
        /// The scope is ignored, so the search works whether or not Connect was called, whereas
        /// System.Management runs the query through that scope and connects it when needed.
        /// </summary>
        public ManagementObjectSearcher(ManagementScope scope, SelectQuery query)
        {
            this.query = query;
        }

        /// <summary>Answers "Select * From IIsWebServer Where Name = 'W3SVC/id'" with that site, if any.</summary>
        public ManagementObjectCollection Get()
        {
            // Any query other than this one form throws, whereas WMI evaluates any valid WQL
            // query.
            Match m = Regex.Match(query.QueryString, @"^Select \* From IIsWebServer Where Name = 'W3SVC/([^']*)'$", RegexOptions.IgnoreCase);
            if (!m.Success) throw new COMException("Invalid query", unchecked((int)0x80041017));
            MetabaseNode site = Metabase.W3SVC.Child(m.Groups[1].Value);
            return new ManagementObjectCollection(site == null ? new ManagementObject[0] : new[] { new ManagementObject(site) });
        }

        public void Dispose() { }
    }

    public class ManagementObjectCollection : IEnumerable
    {
        private readonly ManagementObject[] objects;

        internal ManagementObjectCollection(ManagementObject[] objects)
        {
            this.objects = objects;
        }

        public IEnumerator GetEnumerator()
        {
            return objects.GetEnumerator();
        }
    }

    public class ManagementObject
    {
        private readonly MetabaseNode site;

        internal ManagementObject(MetabaseNode site)
        {
            this.site = site;
        }

        /// <summary>Start, Stop and Pause set the site's ServerState to 2, 4 and 6.</summary>
        public object InvokeMethod(string methodName, object[] args)
        {
            // The arguments are ignored and 0 comes back whatever the method, whereas
            // System.Management returns the WMI method's own return value.
            int state = Array.IndexOf(new[] { "Start", "Stop", "Pause" }, methodName);
            if (state < 0) throw new COMException("Method not found", unchecked((int)0x80041011));
            site.Properties["ServerState"] = new List<object> { 2 + 2 * state };
            return 0;
        }
    }
}
