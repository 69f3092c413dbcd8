// Stand-in for the System.Management classes the suite calls (typed WMI access), answering from
// the stand-in hosts of WmiStore. Only the members the callers use.
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace System.Management
{
    public enum ManagementStatus
    {
        Failed = unchecked((int)0x80041001),
        NotFound = unchecked((int)0x80041002),
        InvalidNamespace = unchecked((int)0x8004100E),
        InvalidClass = unchecked((int)0x80041010),
        InvalidQuery = unchecked((int)0x80041017),
        LocalCredentials = unchecked((int)0x80041064)
    }

    public class ManagementException : SystemException
    {
        readonly ManagementStatus errorCode = ManagementStatus.Failed;

        public ManagementException(string message) : base(message) { }

        internal ManagementException(ManagementStatus status, string message) : base(message)
        {
            errorCode = status;
            HResult = (int)status;
        }

        public ManagementStatus ErrorCode { get { return errorCode; } }
    }

    public enum ImpersonationLevel { Default = 0, Impersonate = 3 }

    public enum AuthenticationLevel { Default = 0, PacketPrivacy = 6 }

    public class ConnectionOptions
    {
        public string Username { get; set; }
        public string Password { get; set; }
        public ImpersonationLevel Impersonation { get; set; } = ImpersonationLevel.Impersonate;
        public AuthenticationLevel Authentication { get; set; }
        public bool EnablePrivileges { get; set; }
    }

    public class ObjectGetOptions { }
    public class EnumerationOptions { }
    public class InvokeMethodOptions { }

    public class ManagementPath
    {
        public ManagementPath(string path) { Path = path; }
        public string Path { get; set; }
        public override string ToString() { return Path ?? ""; }
    }

    public class ManagementScope
    {
        ConnectionOptions options;
        WmiNamespace ns;

        public ManagementScope() : this(new ManagementPath(@"\\.\root\cimv2"), null) { }
        public ManagementScope(string path) : this(new ManagementPath(path), null) { }
        public ManagementScope(string path, ConnectionOptions options) : this(new ManagementPath(path), options) { }

        public ManagementScope(ManagementPath path, ConnectionOptions options)
        {
            Path = path;
            this.options = options;
        }

        public ManagementPath Path { get; set; }

        public ConnectionOptions Options
        {
            get { return options ?? (options = new ConnectionOptions()); }
            set { options = value; }
        }

        public bool IsConnected { get { return ns != null; } }

        public void Connect()
        {
            string server, nsPath, objectPart;
            WmiStore.SplitPath(Path.Path, out server, out nsPath, out objectPart);
            ns = WmiStore.Connect(server, nsPath, Options.Username, Options.Password);
        }

        // Reading through a scope that was never connected connects it first, as WMI does.
        internal WmiNamespace Namespace
        {
            get
            {
                if (ns == null) Connect();
                return ns;
            }
        }
    }

    public class ObjectQuery
    {
        public ObjectQuery(string query) { QueryString = query; }
        public virtual string QueryString { get; set; }
    }

    public class SelectQuery : ObjectQuery
    {
        public SelectQuery(string query) : base(query) { }
    }

    public class ManagementObjectSearcher : IDisposable
    {
        public ManagementObjectSearcher(ManagementScope scope, ObjectQuery query)
        {
            Scope = scope;
            Query = query;
        }

        public ManagementScope Scope { get; set; }
        public ObjectQuery Query { get; set; }

        public ManagementObjectCollection Get()
        {
            string[] selected;
            List<WmiInstance> found = WmiStore.Select(Scope.Namespace, Query.QueryString, out selected);
            return new ManagementObjectCollection(found.Select(i => ManagementObject.Of(i, Scope, selected)));
        }

        public void Dispose() { }
    }

    public class ManagementObjectCollection : IEnumerable, IDisposable
    {
        readonly List<ManagementBaseObject> items;

        internal ManagementObjectCollection(IEnumerable<ManagementBaseObject> items)
        {
            this.items = items.ToList();
        }

        public int Count { get { return items.Count; } }
        public ManagementObjectEnumerator GetEnumerator() { return new ManagementObjectEnumerator(items); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
        public void Dispose() { }

        public class ManagementObjectEnumerator : IEnumerator, IDisposable
        {
            readonly List<ManagementBaseObject> items;
            int index = -1;

            internal ManagementObjectEnumerator(List<ManagementBaseObject> items) { this.items = items; }

            public ManagementBaseObject Current { get { return items[index]; } }
            object IEnumerator.Current { get { return Current; } }
            public bool MoveNext() { return ++index < items.Count; }
            public void Reset() { index = -1; }
            public void Dispose() { }
        }
    }

    public class PropertyData
    {
        internal PropertyData(string name, string cimType, bool isArray, object value)
        {
            Name = name;
            CimTypeName = cimType;
            IsArray = isArray;
            Value = value;
        }

        public string Name { get; }
        public object Value { get; set; }
        public bool IsArray { get; }
        internal string CimTypeName { get; }
    }

    public class PropertyDataCollection : IEnumerable
    {
        readonly List<PropertyData> props;

        internal PropertyDataCollection(List<PropertyData> props) { this.props = props; }

        public virtual PropertyData this[string propertyName]
        {
            get
            {
                PropertyData p = props.Find(x => string.Equals(x.Name, propertyName, StringComparison.OrdinalIgnoreCase));
                if (p == null) throw new ManagementException(ManagementStatus.NotFound, "Not found ");
                return p;
            }
        }

        public IEnumerator GetEnumerator() { return props.GetEnumerator(); }
    }

    public class ManagementBaseObject : IDisposable
    {
        internal List<PropertyData> props = new List<PropertyData>();
        internal string className;

        internal ManagementBaseObject() { }

        // An object of a class with all its properties empty (method parameters, results).
        internal ManagementBaseObject(string className, IEnumerable<CimProperty> properties)
        {
            this.className = className;
            props = properties.Select(p => new PropertyData(p.Name, p.Type, p.IsArray, null)).ToList();
        }

        public virtual object this[string propertyName]
        {
            get { return GetPropertyValue(propertyName); }
            set { SetPropertyValue(propertyName, value); }
        }

        public PropertyDataCollection Properties { get { return new PropertyDataCollection(Props); } }

        internal virtual List<PropertyData> Props { get { return props; } }

        // Also the system properties __CLASS, __PATH and __RELPATH.
        public object GetPropertyValue(string propertyName)
        {
            if (string.Equals(propertyName, "__CLASS", StringComparison.OrdinalIgnoreCase)) return className;
            if (string.Equals(propertyName, "__PATH", StringComparison.OrdinalIgnoreCase)) return Instance == null ? null : Instance.Path;
            if (string.Equals(propertyName, "__RELPATH", StringComparison.OrdinalIgnoreCase)) return Instance == null ? null : Instance.RelPath;
            return Properties[propertyName].Value;
        }

        public void SetPropertyValue(string propertyName, object propertyValue)
        {
            Properties[propertyName].Value = propertyValue;
        }

        internal string ClassName { get { return className; } }

        // The instance of the stand-in data this object shows, if any.
        internal virtual WmiInstance Instance { get { return null; } }

        public void Dispose() { }
    }

    public class ManagementObject : ManagementBaseObject
    {
        WmiInstance instance;
        ManagementPath path;

        internal ManagementObject() { }

        // Bound to the object the path names when first read.
        public ManagementObject(string path)
        {
            this.path = new ManagementPath(path);
        }

        internal static ManagementObject Of(WmiInstance i, ManagementScope scope, string[] selected)
        {
            var o = new ManagementObject { Scope = scope };
            o.Bind(i, selected);
            return o;
        }

        void Bind(WmiInstance i, string[] selected)
        {
            instance = i;
            className = i.Class.Name;
            props = i.Class.Properties.Where(p => selected == null || selected.Any(s => string.Equals(s, p.Name, StringComparison.OrdinalIgnoreCase)))
                .Select(p => new PropertyData(p.Name, p.Type == "ref" ? "string" : p.Type, p.IsArray, i.Get(p))).ToList();
            path = new ManagementPath(i.Path);
        }

        internal override List<PropertyData> Props
        {
            get
            {
                Resolve();
                return props;
            }
        }

        internal override WmiInstance Instance
        {
            get
            {
                Resolve();
                return instance;
            }
        }

        void Resolve()
        {
            if (instance != null || path == null || this is ManagementClass) return;
            string server, nsPath, relPath;
            WmiStore.SplitPath(path.Path, out server, out nsPath, out relPath);
            if (relPath == null)
            {
                // A relative path ("Class.Key='v'") names an object of the object's scope.
                relPath = path.Path;
                if (Scope == null) Scope = new ManagementScope();
            }
            if (Scope == null) Scope = new ManagementScope(@"\\" + server + @"\" + nsPath);
            Bind(WmiStore.Resolve(Scope.Namespace, relPath), null);
        }

        public virtual ManagementScope Scope { get; set; }

        public virtual ManagementPath Path
        {
            get { return path; }
            set { path = value; }
        }

        public ManagementObjectCollection GetRelated(string relatedClass)
        {
            return GetRelated(relatedClass, null, null, null, null, null, false, null);
        }

        public ManagementObjectCollection GetRelated(string relatedClass, string relationshipClass, string relationshipQualifier, string relatedQualifier,
                                                     string relatedRole, string thisRole, bool classDefinitionsOnly, EnumerationOptions options)
        {
            if (relatedClass != null) WmiStore.Class(relatedClass, Instance.Namespace);
            if (relationshipClass != null) WmiStore.Class(relationshipClass, Instance.Namespace);
            return new ManagementObjectCollection(WmiStore.Associators(Instance, relationshipClass, relatedClass, relatedRole, thisRole).Select(i => Of(i, Scope, null)));
        }

        public ManagementObjectCollection GetRelationships(string relationshipClass)
        {
            if (relationshipClass != null) WmiStore.Class(relationshipClass, Instance.Namespace);
            return new ManagementObjectCollection(WmiStore.References(Instance, relationshipClass, null).Select(i => Of(i, Scope, null)));
        }

        public ManagementBaseObject GetMethodParameters(string methodName)
        {
            WmiMethod m = WmiMethods.Find(MethodClass, methodName);
            return new ManagementBaseObject("__PARAMETERS", m.In);
        }

        public ManagementBaseObject InvokeMethod(string methodName, ManagementBaseObject inParameters, InvokeMethodOptions options)
        {
            WmiMethod m = WmiMethods.Find(MethodClass, methodName);
            var call = new WmiMethodCall
            {
                Namespace = this is ManagementClass ? Scope.Namespace : Instance.Namespace,
                Target = this is ManagementClass ? null : Instance,
                In = inParameters ?? new ManagementBaseObject("__PARAMETERS", m.In),
                Out = new ManagementBaseObject("__PARAMETERS", m.Out)
            };
            call.Out["ReturnValue"] = m.Run(call);
            return call.Out;
        }

        internal virtual CimClass MethodClass { get { return Instance.Class; } }
    }

    public class ManagementClass : ManagementObject
    {
        public ManagementClass(string path) : base(path)
        {
            ObjectPath(path);
        }

        public ManagementClass(ManagementScope scope, ManagementPath path, ObjectGetOptions options) : base(path.Path)
        {
            Scope = scope;
            ObjectPath(path.Path);
        }

        // "Msvm_ComputerSystem" or "\\host\namespace:Msvm_ComputerSystem": the class, and the scope
        // the path names (the local root\cimv2 when it names none).
        void ObjectPath(string path)
        {
            string server, nsPath, className;
            WmiStore.SplitPath(path, out server, out nsPath, out className);
            if (className == null) { className = nsPath; nsPath = @"root\cimv2"; }
            this.className = className;
            if (Scope == null) Scope = new ManagementScope(@"\\" + server + @"\" + nsPath);
        }

        public ManagementObjectCollection GetInstances()
        {
            string[] selected;
            return new ManagementObjectCollection(WmiStore.Select(Scope.Namespace, "select * from " + className, out selected).Select(i => Of(i, Scope, null)));
        }

        internal override CimClass MethodClass { get { return WmiStore.Class(className, Scope.Namespace); } }
    }

    public static class ManagementDateTimeConverter
    {
        // "yyyymmddHHMMSS.mmmmmmsUUU" (UUU: minutes from UTC) to local time.
        public static DateTime ToDateTime(string dmtfDate)
        {
            try
            {
                var t = new DateTime(Int(dmtfDate, 0, 4), Int(dmtfDate, 4, 2), Int(dmtfDate, 6, 2), Int(dmtfDate, 8, 2), Int(dmtfDate, 10, 2), Int(dmtfDate, 12, 2), DateTimeKind.Unspecified)
                    .AddTicks(Int(dmtfDate, 15, 6) * 10L);
                int offset = Int(dmtfDate, 22, 3) * (dmtfDate[21] == '-' ? -1 : 1);
                return DateTime.SpecifyKind(t.AddMinutes(-offset), DateTimeKind.Utc).ToLocalTime();
            }
            catch (Exception)
            {
                throw new ArgumentOutOfRangeException("dmtfDate");
            }
        }

        // "ddddddddHHMMSS.mmmmmm:000" to a time span.
        public static TimeSpan ToTimeSpan(string dmtfTimespan)
        {
            if (dmtfTimespan == null || dmtfTimespan.Length != 25 || dmtfTimespan.Substring(21) != ":000")
                throw new ArgumentOutOfRangeException("dmtfTimespan");
            return new TimeSpan(Int(dmtfTimespan, 0, 8), Int(dmtfTimespan, 8, 2), Int(dmtfTimespan, 10, 2), Int(dmtfTimespan, 12, 2))
                .Add(TimeSpan.FromTicks(Int(dmtfTimespan, 15, 6) * 10L));
        }

        static int Int(string s, int start, int length)
        {
            return int.Parse(s.Substring(start, length), NumberStyles.None, CultureInfo.InvariantCulture);
        }
    }
}
