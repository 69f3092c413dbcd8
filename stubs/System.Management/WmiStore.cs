// Stand-in WMI store: reads the stand-in hosts (stubs/wmi/hosts.xml, copied to wmi/hosts.xml beside
// this assembly; the environment variable WMI_STANDIN_DATA may name another file), resolves
// host and namespace of a scope, evaluates the WQL the callers send, follows associations and
// builds object paths. Unknown hosts fail as an unreachable host does (RPC server unavailable).
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;

namespace System.Management
{
    internal sealed class CimProperty
    {
        public string Name;
        public string Type;     // CIM type without "[]": string, boolean, uint16, ..., datetime, ref, object
        public bool IsArray;
    }

    internal sealed class CimClass
    {
        public string Name;
        public CimClass Super;
        public readonly List<CimProperty> Properties = new List<CimProperty>();
        public readonly List<string> Keys = new List<string>();
        public string[] Namespaces;     // where the class stands; null: in every namespace

        public CimProperty Find(string name)
        {
            return Properties.Find(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        public bool IsA(string name)
        {
            for (CimClass c = this; c != null; c = c.Super)
                if (string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase)) return true;
            return false;
        }

        // An association is a class with scalar references (its two ends).
        public bool IsAssociation
        {
            get { return Properties.Any(p => p.Type == "ref" && !p.IsArray); }
        }
    }

    internal sealed class WmiInstance
    {
        public CimClass Class;
        public WmiNamespace Namespace;
        public string Id;
        public readonly Dictionary<string, object> Values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        // Attributes written "_name" in the data file: what a provider knows of the object
        // without showing it as a property (for example the owner of a process).
        public readonly Dictionary<string, string> Private = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public string RelPath
        {
            get
            {
                if (Class.Keys.Count == 0) return Class.Name + "=@";
                return Class.Name + "." + string.Join(",", Class.Keys.Select(k => k + "=" + WmiStore.KeyLiteral(Values.ContainsKey(k) ? Values[k] : null)));
            }
        }

        public string Path
        {
            get { return @"\\" + Namespace.Host.Name + @"\" + Namespace.Name + ":" + RelPath; }
        }

        // The value a reader sees: references become object paths.
        public object Get(CimProperty p)
        {
            object v;
            if (!Values.TryGetValue(p.Name, out v) || v == null) return null;
            if (p.Type != "ref") return v;
            if (p.IsArray) return ((string[])v).Select(id => Namespace.ById(id).Path).ToArray();
            return Namespace.ById((string)v).Path;
        }

        // The instance at the end of a reference property, or null.
        public WmiInstance Target(CimProperty p)
        {
            object v;
            if (p.Type != "ref" || p.IsArray || !Values.TryGetValue(p.Name, out v) || v == null) return null;
            return Namespace.ById((string)v);
        }
    }

    internal sealed class WmiNamespace
    {
        public WmiHost Host;
        public string Name;
        public readonly List<WmiInstance> Instances = new List<WmiInstance>();
        readonly Dictionary<string, WmiInstance> byId = new Dictionary<string, WmiInstance>(StringComparer.OrdinalIgnoreCase);

        public void Add(WmiInstance i)
        {
            Instances.Add(i);
            if (i.Id != null) byId.Add(i.Id, i);
        }

        public WmiInstance ById(string id)
        {
            WmiInstance i;
            if (!byId.TryGetValue(id, out i)) throw new InvalidDataException("hosts.xml: no instance with id \"" + id + "\" in " + Host.Name + @"\" + Name);
            return i;
        }
    }

    internal sealed class WmiHost
    {
        public string Name;
        public string[] Aliases;
        public bool Local;
        public string User;
        public string Password;
        public readonly Dictionary<string, WmiNamespace> Namespaces = new Dictionary<string, WmiNamespace>(StringComparer.OrdinalIgnoreCase);
        // Registry read through StdRegProv: full key path ("HKEY_LOCAL_MACHINE\...") -> values.
        public readonly Dictionary<string, Dictionary<string, string>> Registry = new Dictionary<string, Dictionary<string, string>>(StringComparer.OrdinalIgnoreCase);

        public bool IsNamed(string name)
        {
            if (string.Equals(name, Name, StringComparison.OrdinalIgnoreCase) || Aliases.Any(a => string.Equals(a, name, StringComparison.OrdinalIgnoreCase)))
                return true;
            return Local && (name == "" || name == "." || string.Equals(name, "localhost", StringComparison.OrdinalIgnoreCase) ||
                             name == "127.0.0.1" || string.Equals(name, Environment.MachineName, StringComparison.OrdinalIgnoreCase));
        }
    }

    internal static class WmiStore
    {
        static readonly object gate = new object();
        static List<WmiHost> hosts;
        static Dictionary<string, CimClass> classes;

        public static string DataFile
        {
            get
            {
                string file = Environment.GetEnvironmentVariable("WMI_STANDIN_DATA");
                if (string.IsNullOrEmpty(file))
                    file = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(typeof(WmiStore).Assembly.Location), "wmi", "hosts.xml");
                return file;
            }
        }

        static void Load()
        {
            lock (gate)
            {
                if (hosts != null) return;
                var doc = new XmlDocument();
                doc.Load(DataFile);
                var cls = new Dictionary<string, CimClass>(StringComparer.OrdinalIgnoreCase);
                foreach (XmlElement e in doc.DocumentElement.SelectNodes("class"))
                {
                    var c = new CimClass { Name = e.GetAttribute("name") };
                    if (e.HasAttribute("in")) c.Namespaces = e.GetAttribute("in").Split(' ');
                    string super = e.GetAttribute("super");
                    if (super.Length > 0)
                    {
                        c.Super = cls[super];
                        c.Properties.AddRange(c.Super.Properties);
                        c.Keys.AddRange(c.Super.Keys);
                    }
                    foreach (string k in e.GetAttribute("keys").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                        c.Keys.Add(k.Trim());
                    foreach (XmlElement p in e.SelectNodes("p"))
                    {
                        string t = p.HasAttribute("t") ? p.GetAttribute("t") : "string";
                        bool arr = t.EndsWith("[]");
                        // A subclass may declare an inherited property again with its own type.
                        c.Properties.RemoveAll(x => x.Name == p.GetAttribute("n"));
                        c.Properties.Add(new CimProperty { Name = p.GetAttribute("n"), Type = arr ? t.Substring(0, t.Length - 2) : t, IsArray = arr });
                    }
                    cls.Add(c.Name, c);
                }
                var list = new List<WmiHost>();
                foreach (XmlElement he in doc.DocumentElement.SelectNodes("host"))
                {
                    var h = new WmiHost
                    {
                        // "." is the machine the program runs on.
                        Name = he.GetAttribute("name") == "." ? Environment.MachineName : he.GetAttribute("name"),
                        Aliases = he.GetAttribute("aliases").Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries),
                        Local = he.GetAttribute("local") == "true",
                        User = he.HasAttribute("user") ? he.GetAttribute("user") : null,
                        Password = he.GetAttribute("password")
                    };
                    foreach (XmlElement ne in he.SelectNodes("namespace"))
                    {
                        var ns = new WmiNamespace { Host = h, Name = ne.GetAttribute("name") };
                        foreach (XmlElement ie in ne.ChildNodes.OfType<XmlElement>())
                            ns.Add(ReadInstance(ie, ns, cls));
                        h.Namespaces.Add(ns.Name, ns);
                    }
                    foreach (XmlElement ke in he.SelectNodes("registry/key"))
                    {
                        var values = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                        foreach (XmlElement ve in ke.SelectNodes("value"))
                            values[ve.GetAttribute("name")] = ve.InnerText;
                        h.Registry[ke.GetAttribute("path")] = values;
                    }
                    list.Add(h);
                }
                classes = cls;
                hosts = list;
            }
        }

        static WmiInstance ReadInstance(XmlElement ie, WmiNamespace ns, Dictionary<string, CimClass> cls)
        {
            CimClass c;
            if (!cls.TryGetValue(ie.LocalName, out c)) throw new InvalidDataException("hosts.xml: class " + ie.LocalName + " is not declared");
            var inst = new WmiInstance { Class = c, Namespace = ns, Id = ie.HasAttribute("id") ? ie.GetAttribute("id") : null };
            foreach (XmlAttribute a in ie.Attributes)
            {
                if (a.Name == "id") continue;
                if (a.Name.StartsWith("_")) { inst.Private[a.Name.Substring(1)] = a.Value; continue; }
                CimProperty p = Declared(c, a.Name);
                string text = a.Value.Replace("{host}", ns.Host.Name);
                inst.Values[p.Name] = p.IsArray ? ToArray(p, text.Split('|')) : Parse(p.Type, text);
            }
            foreach (var group in ie.ChildNodes.OfType<XmlElement>().GroupBy(x => x.LocalName))
            {
                CimProperty p = Declared(c, group.Key);
                inst.Values[p.Name] = ToArray(p, group.Select(x => x.InnerText.Replace("{host}", ns.Host.Name)).ToArray());
            }
            return inst;
        }

        static CimProperty Declared(CimClass c, string name)
        {
            CimProperty p = c.Find(name);
            if (p == null) throw new InvalidDataException("hosts.xml: " + c.Name + " has no property " + name);
            return p;
        }

        static object ToArray(CimProperty p, string[] texts)
        {
            if (!p.IsArray) throw new InvalidDataException("hosts.xml: " + p.Name + " is not an array");
            Array a = Array.CreateInstance(ClrType(p.Type), texts.Length);
            for (int i = 0; i < texts.Length; i++) a.SetValue(Parse(p.Type, texts[i]), i);
            return a;
        }

        internal static Type ClrType(string cimType)
        {
            switch (cimType)
            {
                case "boolean": return typeof(bool);
                case "uint8": return typeof(byte);
                case "sint8": return typeof(sbyte);
                case "uint16": return typeof(ushort);
                case "sint16": return typeof(short);
                case "uint32": return typeof(uint);
                case "sint32": return typeof(int);
                case "uint64": return typeof(ulong);
                case "sint64": return typeof(long);
                case "real32": return typeof(float);
                case "real64": return typeof(double);
                case "object": return typeof(ManagementBaseObject);
                default: return typeof(string);   // string, datetime, ref (id, read as a path)
            }
        }

        static object Parse(string cimType, string text)
        {
            Type t = ClrType(cimType);
            if (t == typeof(string)) return text;
            if (t == typeof(bool)) return bool.Parse(text);
            return Convert.ChangeType(text, t, CultureInfo.InvariantCulture);
        }

        // ---- hosts, scopes and paths ----

        // Splits "\\server\root\cimv2[:Class.Key=...]" into its parts; a path without a server is local.
        internal static void SplitPath(string path, out string server, out string nsPath, out string objectPart)
        {
            path = (path ?? "").Replace('/', '\\');
            server = ".";
            if (path.StartsWith(@"\\"))
            {
                int end = path.IndexOf('\\', 2);
                server = end < 0 ? path.Substring(2) : path.Substring(2, end - 2);
                path = end < 0 ? "" : path.Substring(end + 1);
            }
            int colon = path.IndexOf(':');
            // A colon inside key values ("Class.InstanceID=\"Microsoft:...\"") does not end a namespace.
            if (colon >= 0 && path.Substring(0, colon).IndexOfAny(new[] { '.', '=', '"', '\'' }) >= 0) colon = -1;
            nsPath = (colon < 0 ? path : path.Substring(0, colon)).Trim('\\');
            objectPart = colon < 0 ? null : path.Substring(colon + 1);
        }

        internal static WmiHost FindHost(string server)
        {
            Load();
            WmiHost h = hosts.FirstOrDefault(x => x.IsNamed(server));
            if (h == null)
                throw new COMException("The RPC server is unavailable. (Exception from HRESULT: 0x800706BA)", unchecked((int)0x800706BA));
            return h;
        }

        // What connecting to a namespace of a host checks, in the order WMI does.
        internal static WmiNamespace Connect(string server, string nsPath, string user, string password)
        {
            WmiHost h = FindHost(server);
            if (!string.IsNullOrEmpty(user))
            {
                if (h.Local)
                    throw new ManagementException(ManagementStatus.LocalCredentials, "User credentials cannot be used for local connections ");
                if (h.User != null && !(UserMatches(h, user) && password == h.Password))
                    throw new UnauthorizedAccessException("Access is denied. (Exception from HRESULT: 0x80070005 (E_ACCESSDENIED))");
            }
            WmiNamespace ns;
            if (nsPath.Length == 0) nsPath = @"root\cimv2";
            if (!h.Namespaces.TryGetValue(nsPath, out ns))
                throw new ManagementException(ManagementStatus.InvalidNamespace, "Invalid namespace ");
            return ns;
        }

        // "DOMAIN\user", "user@domain" and the bare name all name the host's account.
        static bool UserMatches(WmiHost h, string user)
        {
            string bare = h.User.Contains('\\') ? h.User.Substring(h.User.IndexOf('\\') + 1) : h.User;
            return string.Equals(user, h.User, StringComparison.OrdinalIgnoreCase) || string.Equals(user, bare, StringComparison.OrdinalIgnoreCase) ||
                   user.StartsWith(bare + "@", StringComparison.OrdinalIgnoreCase);
        }

        internal static CimClass Class(string name, WmiNamespace ns = null)
        {
            Load();
            CimClass c;
            if (name == null || !classes.TryGetValue(name.Trim(), out c) ||
                (ns != null && c.Namespaces != null && !c.Namespaces.Contains(ns.Name, StringComparer.OrdinalIgnoreCase)))
                throw new ManagementException(ManagementStatus.InvalidClass, "Invalid class ");
            return c;
        }

        internal static string KeyLiteral(object v)
        {
            if (v is string || v == null) return "\"" + ((string)v ?? "").Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"";
            if (v is bool) return (bool)v ? "TRUE" : "FALSE";
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }

        // Finds the instance an object path names ("Class.Key=\"v\",..." in a namespace).
        internal static WmiInstance Resolve(WmiNamespace ns, string relPath)
        {
            string className = relPath, keyPart = "";
            int dot = relPath.IndexOfAny(new[] { '.', '=' });
            if (dot >= 0) { className = relPath.Substring(0, dot); keyPart = relPath.Substring(dot + 1); }
            CimClass c = Class(className, ns);
            var keys = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            var lex = new WqlLexer(keyPart == "@" ? "" : keyPart);
            while (!lex.AtEnd)
            {
                string name = lex.Next();
                lex.Expect("=");
                object lit = lex.Literal();
                keys[name] = Convert.ToString(lit, CultureInfo.InvariantCulture);
                if (!lex.AtEnd) lex.Expect(",");
            }
            WmiInstance found = ns.Instances.FirstOrDefault(i => i.Class.IsA(c.Name) &&
                keys.All(k => string.Equals(Convert.ToString(i.Values.ContainsKey(k.Key) ? i.Values[k.Key] : null, CultureInfo.InvariantCulture), k.Value, StringComparison.OrdinalIgnoreCase)));
            if (found == null) throw new ManagementException(ManagementStatus.NotFound, "Not found ");
            return found;
        }

        // ---- WQL: SELECT props FROM class [WHERE condition] ----

        internal static List<WmiInstance> Select(WmiNamespace ns, string query, out string[] selected)
        {
            var lex = new WqlLexer(query ?? "");
            try
            {
                lex.Keyword("SELECT");
                var props = new List<string>();
                if (lex.Peek() == "*") { lex.Next(); }
                else
                {
                    props.Add(lex.Next());
                    while (lex.Peek() == ",") { lex.Next(); props.Add(lex.Next()); }
                }
                lex.Keyword("FROM");
                CimClass c = Class(lex.Next(), ns);
                WqlCondition where = null;
                if (!lex.AtEnd)
                {
                    lex.Keyword("WHERE");
                    where = WqlCondition.Parse(lex, c);
                }
                if (!lex.AtEnd) throw new FormatException();
                foreach (string p in props)
                    if (c.Find(p) == null) throw new ManagementException(ManagementStatus.InvalidQuery, "Invalid query ");
                selected = props.Count == 0 ? null : props.ToArray();
                return Candidates(ns, c, query).Where(i => i.Class.IsA(c.Name) && (where == null || where.IsTrue(i))).ToList();
            }
            catch (FormatException)
            {
                throw new ManagementException(ManagementStatus.InvalidQuery, "Invalid query ");
            }
        }

        // Stored instances, or for Win32_PingStatus the answer for the address asked: status 0 for
        // a stand-in host, none (an unresolved name) for any other.
        static IEnumerable<WmiInstance> Candidates(WmiNamespace ns, CimClass c, string query)
        {
            if (!c.IsA("Win32_PingStatus")) return ns.Instances;
            var m = System.Text.RegularExpressions.Regex.Match(query, @"Address\s*=\s*['""]([^'""]*)['""]", System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            if (!m.Success) throw new ManagementException(ManagementStatus.InvalidQuery, "Invalid query ");
            var ping = new WmiInstance { Class = c, Namespace = ns };
            ping.Values["Address"] = m.Groups[1].Value;
            Load();
            if (hosts.Any(h => h.IsNamed(m.Groups[1].Value))) ping.Values["StatusCode"] = 0u;
            return new[] { ping };
        }

        // ---- associations ----

        // ASSOCIATORS OF {obj} WHERE AssocClass/ResultClass/ResultRole/Role.
        internal static List<WmiInstance> Associators(WmiInstance obj, string assocClass, string resultClass, string resultRole, string role)
        {
            var result = new List<WmiInstance>();
            foreach (WmiInstance a in obj.Namespace.Instances)
            {
                if (!a.Class.IsAssociation || (assocClass != null && !a.Class.IsA(assocClass.Trim()))) continue;
                List<CimProperty> ends = a.Class.Properties.Where(p => p.Type == "ref" && !p.IsArray).ToList();
                if (!ends.Any(p => a.Target(p) == obj && (role == null || string.Equals(p.Name, role, StringComparison.OrdinalIgnoreCase)))) continue;
                foreach (CimProperty p in ends)
                {
                    WmiInstance other = a.Target(p);
                    if (other == null || other == obj) continue;
                    if (resultRole != null && !string.Equals(p.Name, resultRole, StringComparison.OrdinalIgnoreCase)) continue;
                    if (resultClass != null && !other.Class.IsA(resultClass.Trim())) continue;
                    if (!result.Contains(other)) result.Add(other);
                }
            }
            return result;
        }

        // REFERENCES OF {obj} WHERE ResultClass/Role.
        internal static List<WmiInstance> References(WmiInstance obj, string resultClass, string role)
        {
            return obj.Namespace.Instances.Where(a => a.Class.IsAssociation &&
                (resultClass == null || a.Class.IsA(resultClass.Trim())) &&
                a.Class.Properties.Any(p => p.Type == "ref" && !p.IsArray && a.Target(p) == obj &&
                    (role == null || string.Equals(p.Name, role, StringComparison.OrdinalIgnoreCase)))).ToList();
        }

        // An instance as CIM-XML (DTD 2.0), the form embedded instances take in method results.
        internal static string ToCimXml(string className, IEnumerable<PropertyData> props)
        {
            var sb = new StringBuilder();
            using (var w = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true }))
            {
                w.WriteStartElement("INSTANCE");
                w.WriteAttributeString("CLASSNAME", className);
                foreach (PropertyData p in props)
                {
                    w.WriteStartElement(p.IsArray ? "PROPERTY.ARRAY" : "PROPERTY");
                    w.WriteAttributeString("NAME", p.Name);
                    w.WriteAttributeString("TYPE", p.CimTypeName == "ref" ? "string" : p.CimTypeName);
                    if (p.Value is Array)
                    {
                        w.WriteStartElement("VALUE.ARRAY");
                        foreach (object v in (Array)p.Value) w.WriteElementString("VALUE", CimText(v));
                        w.WriteEndElement();
                    }
                    else if (p.Value != null)
                        w.WriteElementString("VALUE", CimText(p.Value));
                    w.WriteEndElement();
                }
                w.WriteEndElement();
            }
            return sb.ToString();
        }

        static string CimText(object v)
        {
            if (v is bool) return (bool)v ? "TRUE" : "FALSE";
            return Convert.ToString(v, CultureInfo.InvariantCulture);
        }
    }

    // Tokens of WQL and of the key part of object paths.
    internal sealed class WqlLexer
    {
        readonly List<string> tokens = new List<string>();
        int pos;

        public WqlLexer(string text)
        {
            int i = 0;
            while (i < text.Length)
            {
                char ch = text[i];
                if (char.IsWhiteSpace(ch)) { i++; continue; }
                if (ch == '\'' || ch == '"')
                {
                    var sb = new StringBuilder();
                    sb.Append('\'');
                    i++;
                    while (i < text.Length && text[i] != ch)
                    {
                        if (text[i] == '\\' && i + 1 < text.Length) i++;
                        sb.Append(text[i++]);
                    }
                    if (i >= text.Length) throw new FormatException();
                    i++;
                    tokens.Add(sb.ToString());
                    continue;
                }
                if ("<>!".IndexOf(ch) >= 0 && i + 1 < text.Length && (text[i + 1] == '=' || text[i + 1] == '>'))
                {
                    tokens.Add(text.Substring(i, 2));
                    i += 2;
                    continue;
                }
                if ("=<>(),*".IndexOf(ch) >= 0) { tokens.Add(ch.ToString()); i++; continue; }
                int start = i;
                while (i < text.Length && !char.IsWhiteSpace(text[i]) && "=<>!(),*'\"".IndexOf(text[i]) < 0) i++;
                if (i == start) throw new FormatException();
                tokens.Add(text.Substring(start, i - start));
            }
        }

        public bool AtEnd { get { return pos >= tokens.Count; } }
        public string Peek() { return AtEnd ? null : tokens[pos]; }

        public string Next()
        {
            if (AtEnd) throw new FormatException();
            return tokens[pos++];
        }

        public void Expect(string token)
        {
            if (Next() != token) throw new FormatException();
        }

        public void Keyword(string word)
        {
            if (!string.Equals(Next(), word, StringComparison.OrdinalIgnoreCase)) throw new FormatException();
        }

        public bool IsKeyword(string word)
        {
            return string.Equals(Peek(), word, StringComparison.OrdinalIgnoreCase);
        }

        // A string (returned without quotes), number, TRUE/FALSE or NULL.
        public object Literal()
        {
            string t = Next();
            if (t.StartsWith("'")) return t.Substring(1);
            if (string.Equals(t, "TRUE", StringComparison.OrdinalIgnoreCase)) return true;
            if (string.Equals(t, "FALSE", StringComparison.OrdinalIgnoreCase)) return false;
            if (string.Equals(t, "NULL", StringComparison.OrdinalIgnoreCase)) return null;
            decimal d;
            if (decimal.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, out d)) return d;
            throw new FormatException();
        }

        public bool IsLiteralNext
        {
            get
            {
                string t = Peek();
                decimal d;
                return t != null && (t.StartsWith("'") || string.Equals(t, "TRUE", StringComparison.OrdinalIgnoreCase) || string.Equals(t, "FALSE", StringComparison.OrdinalIgnoreCase) ||
                                     string.Equals(t, "NULL", StringComparison.OrdinalIgnoreCase) || decimal.TryParse(t, NumberStyles.Float, CultureInfo.InvariantCulture, out d));
            }
        }
    }

    // The WHERE condition: comparisons, LIKE, IS [NOT] NULL joined by AND / OR / NOT and brackets.
    internal abstract class WqlCondition
    {
        public abstract bool IsTrue(WmiInstance i);

        public static WqlCondition Parse(WqlLexer lex, CimClass c)
        {
            WqlCondition left = ParseAnd(lex, c);
            while (lex.IsKeyword("OR")) { lex.Next(); left = new Both(left, ParseAnd(lex, c), false); }
            return left;
        }

        static WqlCondition ParseAnd(WqlLexer lex, CimClass c)
        {
            WqlCondition left = ParseNot(lex, c);
            while (lex.IsKeyword("AND")) { lex.Next(); left = new Both(left, ParseNot(lex, c), true); }
            return left;
        }

        static WqlCondition ParseNot(WqlLexer lex, CimClass c)
        {
            if (lex.IsKeyword("NOT")) { lex.Next(); return new Not(ParseNot(lex, c)); }
            if (lex.Peek() == "(")
            {
                lex.Next();
                WqlCondition inner = Parse(lex, c);
                lex.Expect(")");
                return inner;
            }
            bool literalFirst = lex.IsLiteralNext;
            object lit = null;
            string prop;
            string op;
            if (literalFirst)
            {
                lit = lex.Literal();
                op = Mirror(lex.Next());
                prop = lex.Next();
            }
            else
            {
                prop = lex.Next();
                if (lex.IsKeyword("IS"))
                {
                    lex.Next();
                    bool not = lex.IsKeyword("NOT");
                    if (not) lex.Next();
                    lex.Keyword("NULL");
                    return new Compare(Property(c, prop), not ? "<>" : "=", null);
                }
                op = lex.Next();
                if (string.Equals(op, "LIKE", StringComparison.OrdinalIgnoreCase)) op = "LIKE";
                lit = lex.Literal();
            }
            return new Compare(Property(c, prop), op, lit);
        }

        static CimProperty Property(CimClass c, string name)
        {
            CimProperty p = c.Find(name);
            if (p == null) throw new ManagementException(ManagementStatus.InvalidQuery, "Invalid query ");
            return p;
        }

        static string Mirror(string op)
        {
            switch (op) { case "<": return ">"; case ">": return "<"; case "<=": return ">="; case ">=": return "<="; default: return op; }
        }

        sealed class Both : WqlCondition
        {
            readonly WqlCondition a, b;
            readonly bool and;
            public Both(WqlCondition a, WqlCondition b, bool and) { this.a = a; this.b = b; this.and = and; }
            public override bool IsTrue(WmiInstance i) { return and ? a.IsTrue(i) && b.IsTrue(i) : a.IsTrue(i) || b.IsTrue(i); }
        }

        sealed class Not : WqlCondition
        {
            readonly WqlCondition a;
            public Not(WqlCondition a) { this.a = a; }
            public override bool IsTrue(WmiInstance i) { return !a.IsTrue(i); }
        }

        sealed class Compare : WqlCondition
        {
            readonly CimProperty prop;
            readonly string op;
            readonly object lit;
            public Compare(CimProperty prop, string op, object lit)
            {
                if (new[] { "=", "<>", "!=", "<", ">", "<=", ">=", "LIKE" }.All(o => o != op)) throw new FormatException();
                this.prop = prop; this.op = op; this.lit = lit;
            }

            public override bool IsTrue(WmiInstance i)
            {
                object v = i.Get(prop);
                if (lit == null || v == null)
                    return op == "=" ? v == lit : (op == "<>" || op == "!=") && (v == null) != (lit == null);
                if (op == "LIKE") return Like(Convert.ToString(v, CultureInfo.InvariantCulture), Convert.ToString(lit, CultureInfo.InvariantCulture));
                int cmp;
                if (v is string || lit is string)
                    cmp = string.Compare(Convert.ToString(v, CultureInfo.InvariantCulture), Convert.ToString(lit, CultureInfo.InvariantCulture), StringComparison.OrdinalIgnoreCase);
                else if (v is bool || lit is bool)
                    cmp = Convert.ToBoolean(v) == Convert.ToBoolean(lit) ? 0 : 1;
                else
                    cmp = Convert.ToDecimal(v, CultureInfo.InvariantCulture).CompareTo(Convert.ToDecimal(lit, CultureInfo.InvariantCulture));
                switch (op)
                {
                    case "=": return cmp == 0;
                    case "<": return cmp < 0;
                    case ">": return cmp > 0;
                    case "<=": return cmp <= 0;
                    case ">=": return cmp >= 0;
                    default: return cmp != 0;
                }
            }

            // % any run, _ one character, [set] one of a set; case does not matter.
            static bool Like(string text, string pattern)
            {
                var rx = new StringBuilder("^");
                for (int k = 0; k < pattern.Length; k++)
                {
                    char ch = pattern[k];
                    if (ch == '%') rx.Append(".*");
                    else if (ch == '_') rx.Append('.');
                    else if (ch == '[')
                    {
                        int end = pattern.IndexOf(']', k);
                        if (end < 0) throw new FormatException();
                        rx.Append('[').Append(pattern.Substring(k + 1, end - k - 1).Replace("\\", "\\\\")).Append(']');
                        k = end;
                    }
                    else rx.Append(System.Text.RegularExpressions.Regex.Escape(ch.ToString()));
                }
                return System.Text.RegularExpressions.Regex.IsMatch(text, rx.Append('$').ToString(), System.Text.RegularExpressions.RegexOptions.IgnoreCase | System.Text.RegularExpressions.RegexOptions.Singleline);
            }
        }
    }
}
