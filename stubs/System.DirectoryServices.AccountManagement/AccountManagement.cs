// Stand-in for the framework's System.DirectoryServices.AccountManagement, which Mono does not ship.
// A domain context binds to the directory over LDAP with the credentials given and searches it
// (Novell.Directory.Ldap, the library under Mono's System.DirectoryServices; a principal's
// underlying object is a System.DirectoryServices DirectoryEntry); a machine context reads the host's
// local accounts and groups (Win32_UserAccount, Win32_Group, Win32_GroupUser) through the
// System.Management stand-in (stubs/wmi/hosts.xml). Only the types and members the suite calls.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Management;
using Novell.Directory.Ldap;
using System.Runtime.InteropServices;
using System.Security.Authentication;
using System.Security.Principal;

namespace System.DirectoryServices.AccountManagement
{
    public enum ContextType { Machine = 0, Domain = 1 }

    public enum IdentityType { SamAccountName = 0, Sid = 4, Guid = 5 }

    public enum GroupScope { Local = 0, Global = 1, Universal = 2 }

    public class PrincipalException : SystemException
    {
        public PrincipalException(string message, Exception inner) : base(message, inner) { }
    }

    public class PrincipalServerDownException : PrincipalException
    {
        public PrincipalServerDownException(string message, Exception inner) : base(message, inner) { }
    }

    public class PrincipalOperationException : PrincipalException
    {
        public PrincipalOperationException(string message, Exception inner) : base(message, inner) { }
    }

    public class MultipleMatchesException : PrincipalException
    {
        public MultipleMatchesException(string message) : base(message, null) { }
    }

    public class PrincipalContext : IDisposable
    {
        readonly string password;
        ManagementScope scope;

        public PrincipalContext(ContextType contextType) : this(contextType, null, null, null) { }

        public PrincipalContext(ContextType contextType, string name) : this(contextType, name, null, null) { }

        // Contacts the server with the credentials, as the framework does: a domain context binds to
        // the directory, a machine context connects to the host.
        public PrincipalContext(ContextType contextType, string name, string userName, string password)
        {
            ContextType = contextType;
            Name = name;
            UserName = userName;
            this.password = password;
            if (contextType == ContextType.Domain)
                Directory(c => { });
            else
            {
                scope = new ManagementScope(@"\\" + (string.IsNullOrEmpty(name) ? "." : name) + @"\root\cimv2",
                                            new ConnectionOptions { Username = userName, Password = password });
                Machine(() => scope.Connect());
            }
        }

        public ContextType ContextType { get; }
        public string Name { get; }
        public string UserName { get; }
        public string ConnectedServer { get { return string.IsNullOrEmpty(Name) ? Environment.MachineName : Name; } }

        public void Dispose() { }

        // The entry of the context's server; dn null for its default naming context.
        internal DirectoryEntry Entry(string dn)
        {
            string path = "LDAP://" + Name + (dn == null ? "" : "/" + dn);
            return UserName == null ? new DirectoryEntry(path) : new DirectoryEntry(path, UserName, password);
        }

        // The directory's answers for an LDAP filter under the server's default naming context, each
        // as its path and attributes. Read with Novell.Directory.Ldap, the LDAP library under Mono's
        // System.DirectoryServices, whose DirectorySearcher hands binary values (objectSid,
        // objectGUID) back as text.
        internal List<KeyValuePair<string, Dictionary<string, object[]>>> Search(string filter)
        {
            var found = new List<KeyValuePair<string, Dictionary<string, object[]>>>();
            Directory(c =>
            {
                string baseDn = c.Read("", new[] { "defaultNamingContext" }).getAttribute("defaultNamingContext").StringValue;
                LdapSearchResults results = c.Search(baseDn, LdapConnection.SCOPE_SUB, filter, null, false);
                while (results.hasMore())
                {
                    LdapEntry entry = results.next();
                    var attributes = new Dictionary<string, object[]>(StringComparer.OrdinalIgnoreCase);
                    foreach (LdapAttribute a in entry.getAttributeSet())
                        attributes[a.Name] = Binary.Contains(a.Name)
                            ? a.ByteValueArray.Select(v => (object)(byte[])(Array)v).ToArray()
                            : a.StringValueArray.Cast<object>().ToArray();
                    attributes["distinguishedName"] = new object[] { entry.DN };
                    found.Add(new KeyValuePair<string, Dictionary<string, object[]>>("LDAP://" + Name + "/" + entry.DN, attributes));
                }
            });
            return found;
        }

        static readonly HashSet<string> Binary = new HashSet<string>(StringComparer.OrdinalIgnoreCase) { "objectSid", "objectGUID" };

        // The host's instances of a WMI class.
        internal List<ManagementObject> Query(string wql)
        {
            var found = new List<ManagementObject>();
            Machine(() =>
            {
                using (var searcher = new ManagementObjectSearcher(scope, new ObjectQuery(wql)))
                    foreach (ManagementObject o in searcher.Get()) found.Add(o);
            });
            return found;
        }

        internal string Password { get { return password; } }

        // Connects and binds to the context's server with its credentials (anonymously without),
        // runs act and disconnects. LDAP errors as the framework reports them: a refused bind as
        // wrong credentials, a server that does not answer as one that is down.
        void Directory(Action<LdapConnection> act)
        {
            var c = new LdapConnection();
            try
            {
                c.Connect(Name, 389);
                if (!string.IsNullOrEmpty(UserName)) c.Bind(UserName, password);
                act(c);
            }
            catch (LdapException e) when (e.ResultCode == LdapException.INVALID_CREDENTIALS)
            {
                throw new AuthenticationException("The user name or password is incorrect.", e);
            }
            catch (LdapException e) when (e.ResultCode == LdapException.CONNECT_ERROR || e.ResultCode == LdapException.SERVER_DOWN)
            {
                throw new PrincipalServerDownException("The server could not be contacted.", e);
            }
            catch (LdapException e)
            {
                throw new PrincipalOperationException(e.LdapErrorMessage ?? e.Message, e);
            }
            finally
            {
                if (c.Connected) c.Disconnect();
            }
        }

        static void Machine(Action act)
        {
            try { act(); }
            catch (UnauthorizedAccessException e) { throw new AuthenticationException("The user name or password is incorrect.", e); }
            catch (COMException e) { throw new PrincipalServerDownException("The network path was not found.", e); }
            catch (ManagementException e) { throw new PrincipalOperationException(e.Message, e); }
        }
    }

    public abstract class Principal : IDisposable
    {
        // What the directory or the host answered for this principal; null for a query filter.
        internal Dictionary<string, object[]> Attributes;
        internal string Path;
        internal ManagementObject Instance;

        protected Principal() { }

        public PrincipalContext Context { get; internal set; }

        internal bool IsMachine { get { return Context.ContextType == ContextType.Machine; } }

        internal object First(string attribute)
        {
            if (Instance != null)
            {
                // A property the host's class does not have reads as empty.
                PropertyData d = Instance.Properties.Cast<PropertyData>().FirstOrDefault(x => string.Equals(x.Name, attribute, StringComparison.OrdinalIgnoreCase));
                return d == null ? null : d.Value;
            }
            object[] values;
            return Attributes != null && Attributes.TryGetValue(attribute, out values) && values.Length > 0 ? values[0] : null;
        }

        internal string Text(string attribute)
        {
            object v = First(attribute);
            return v == null ? null : v as string ?? Convert.ToString(v, Globalization.CultureInfo.InvariantCulture);
        }

        internal long Number(string attribute)
        {
            object v = First(attribute);
            return v == null ? 0 : Convert.ToInt64(v, Globalization.CultureInfo.InvariantCulture);
        }

        internal bool Flag(string property) { return Instance != null && First(property) is bool && (bool)First(property); }

        internal DateTime? FileTime(string attribute)
        {
            long t = Number(attribute);
            return t <= 0 || t == long.MaxValue ? (DateTime?)null : DateTime.FromFileTimeUtc(t);
        }

        public string SamAccountName { get { return IsMachine ? Text("Name") : Text("sAMAccountName"); } }
        public string Name { get { return Text(IsMachine ? "Name" : "name") ?? Text("cn"); } }
        public string DisplayName { get { return IsMachine ? Text("FullName") : Text("displayName"); } }
        public string Description { get { return IsMachine ? Text("Description") : Text("description"); } }

        public string DistinguishedName
        {
            get
            {
                if (IsMachine || Path == null) return null;
                return Text("distinguishedName");
            }
        }

        public SecurityIdentifier Sid
        {
            get
            {
                object v = First(IsMachine ? "SID" : "objectSid");
                if (v is byte[]) return new SecurityIdentifier((byte[])v, 0);
                return v == null ? null : new SecurityIdentifier(Convert.ToString(v));
            }
        }

        public Guid? Guid
        {
            get
            {
                var v = IsMachine ? null : First("objectGUID") as byte[];
                return v == null ? (Guid?)null : new Guid(v);
            }
        }

        // The most derived class of the object in the directory; the host's accounts have none.
        public string StructuralObjectClass
        {
            get
            {
                object[] classes;
                return !IsMachine && Attributes != null && Attributes.TryGetValue("objectClass", out classes) && classes.Length > 0
                    ? Convert.ToString(classes[classes.Length - 1]) : null;
            }
        }

        // The directory entry behind the principal: the LDAP entry with the context's credentials, or
        // the host's WinNT entry for a machine account.
        public object GetUnderlyingObject()
        {
            if (Attributes == null && Instance == null) throw new InvalidOperationException("The principal has not been saved.");
            string path = IsMachine ? "WinNT://" + Context.ConnectedServer + "/" + SamAccountName + (this is GroupPrincipal ? ",group" : ",user") : Path;
            return Context.UserName == null ? new DirectoryEntry(path) : new DirectoryEntry(path, Context.UserName, Context.Password);
        }

        public static Principal FindByIdentity(PrincipalContext context, IdentityType identityType, string identityValue)
        {
            return Find(context, identityType, identityValue, true, true);
        }

        internal static Principal Find(PrincipalContext context, IdentityType type, string value, bool users, bool groups)
        {
            List<Principal> found = Searching.All(context, users, groups, null).Where(p => Matches(p, type, value)).ToList();
            if (found.Count > 1) throw new MultipleMatchesException("Multiple principals contain a matching Identity.");
            return found.FirstOrDefault();
        }

        static bool Matches(Principal p, IdentityType type, string value)
        {
            switch (type)
            {
                case IdentityType.Sid: return p.Sid != null && string.Equals(p.Sid.Value, value, StringComparison.OrdinalIgnoreCase);
                case IdentityType.Guid: return p.Guid.HasValue && p.Guid.Value == new Guid(value);
                default:
                    // By SamAccountName (DOMAIN\name names the account as well as the bare name).
                    string bare = value.Contains('\\') ? value.Substring(value.IndexOf('\\') + 1) : value;
                    return string.Equals(p.SamAccountName, bare, StringComparison.OrdinalIgnoreCase);
            }
        }

        public override string ToString() { return Name; }

        public void Dispose() { }
    }

    public abstract class AuthenticablePrincipal : Principal
    {
        const int Disabled = 0x2, CannotChangePassword = 0x40;

        protected AuthenticablePrincipal(PrincipalContext context) { Context = context; }

        int Control { get { return (int)Number("userAccountControl"); } }

        public bool? Enabled { get { return IsMachine ? !Flag("Disabled") : (Control & Disabled) == 0; } }
        public DateTime? LastLogon { get { return IsMachine ? null : FileTime("lastLogon"); } }
        public DateTime? LastPasswordSet { get { return IsMachine ? null : FileTime("pwdLastSet"); } }
        public DateTime? AccountExpirationDate { get { return IsMachine ? null : FileTime("accountExpires"); } }
        public int BadLogonCount { get { return IsMachine ? 0 : (int)Number("badPwdCount"); } }
        public string HomeDirectory { get { return IsMachine ? null : Text("homeDirectory"); } }
        public string ScriptPath { get { return IsMachine ? null : Text("scriptPath"); } }

        public bool UserCannotChangePassword
        {
            get { return IsMachine ? First("PasswordChangeable") is bool && !Flag("PasswordChangeable") : (Control & CannotChangePassword) != 0; }
        }

        // The computers the account may log on from (userWorkstations, comma separated); empty: any.
        public PrincipalValueCollection<string> PermittedWorkstations
        {
            get
            {
                string list = IsMachine ? null : Text("userWorkstations");
                return new PrincipalValueCollection<string>(string.IsNullOrEmpty(list) ? new string[0] : list.Split(','));
            }
        }

        public bool IsAccountLockedOut() { return IsMachine ? Flag("Lockout") : Number("lockoutTime") > 0; }
    }

    public class UserPrincipal : AuthenticablePrincipal
    {
        public UserPrincipal(PrincipalContext context) : base(context) { }

        public string EmailAddress { get { return IsMachine ? null : Text("mail"); } }
    }

    public class GroupPrincipal : Principal
    {
        const int Global = 0x2, DomainLocal = 0x4, Universal = 0x8;
        bool? isSecurityGroup;

        public GroupPrincipal(PrincipalContext context) { Context = context; }

        int Type { get { return (int)Number("groupType"); } }

        // Read from the group; set on a query filter, it limits the search to security groups (or to
        // distribution groups). The host's local groups are all security groups.
        public bool? IsSecurityGroup
        {
            get
            {
                if (Attributes == null && Instance == null) return isSecurityGroup;
                return IsMachine || (Type & unchecked((int)0x80000000)) != 0;
            }
            set { isSecurityGroup = value; }
        }

        public GroupScope? GroupScope
        {
            get
            {
                if (Attributes == null && Instance == null) return null;
                if (IsMachine || (Type & DomainLocal) != 0) return AccountManagement.GroupScope.Local;
                if ((Type & Global) != 0) return AccountManagement.GroupScope.Global;
                if ((Type & Universal) != 0) return AccountManagement.GroupScope.Universal;
                return null;
            }
        }

        // The group's direct members: the accounts its member attribute names, or those the host's
        // Win32_GroupUser associations join to it.
        public PrincipalCollection Members
        {
            get
            {
                var members = new List<Principal>();
                if (IsMachine)
                {
                    foreach (ManagementObject o in Instance.GetRelated(null, "Win32_GroupUser", null, null, "PartComponent", "GroupComponent", false, null))
                        members.Add(Searching.Of(Context, o));
                }
                else if (Attributes != null && Attributes.ContainsKey("member"))
                {
                    var dns = new HashSet<string>(Attributes["member"].Select(Convert.ToString), StringComparer.OrdinalIgnoreCase);
                    members.AddRange(Searching.All(Context, true, true, null).Where(p => dns.Contains(p.DistinguishedName)));
                }
                return new PrincipalCollection(members);
            }
        }

        public static new GroupPrincipal FindByIdentity(PrincipalContext context, IdentityType identityType, string identityValue)
        {
            return (GroupPrincipal)Find(context, identityType, identityValue, false, true);
        }
    }

    // The searches behind PrincipalSearcher and FindByIdentity.
    static class Searching
    {
        const string Users = "(&(objectCategory=person)(objectClass=user))", Groups = "(objectClass=group)";

        internal static List<Principal> All(PrincipalContext context, bool users, bool groups, bool? securityGroups)
        {
            var found = new List<Principal>();
            if (context.ContextType == ContextType.Machine)
            {
                if (users) found.AddRange(context.Query("SELECT * FROM Win32_UserAccount WHERE LocalAccount = TRUE").Select(o => Of(context, o)));
                if (groups && securityGroups != false) found.AddRange(context.Query("SELECT * FROM Win32_Group WHERE LocalAccount = TRUE").Select(o => Of(context, o)));
                return found;
            }
            string filter = users && groups ? "(|" + Users + Groups + ")" : users ? Users : Groups;
            foreach (KeyValuePair<string, Dictionary<string, object[]>> r in context.Search(filter))
            {
                bool isGroup = r.Value.ContainsKey("objectClass") && r.Value["objectClass"].Any(c => string.Equals(Convert.ToString(c), "group", StringComparison.OrdinalIgnoreCase));
                Principal p = isGroup ? (Principal)new GroupPrincipal(context) : new UserPrincipal(context);
                p.Attributes = r.Value;
                p.Path = r.Key;
                if (isGroup && securityGroups.HasValue && ((GroupPrincipal)p).IsSecurityGroup != securityGroups) continue;
                found.Add(p);
            }
            return found;
        }

        internal static Principal Of(PrincipalContext context, ManagementObject o)
        {
            Principal p = string.Equals(Convert.ToString(o["__CLASS"]), "Win32_Group", StringComparison.OrdinalIgnoreCase) ? (Principal)new GroupPrincipal(context) : new UserPrincipal(context);
            p.Instance = o;
            return p;
        }
    }

    public class PrincipalSearcher : IDisposable
    {
        public PrincipalSearcher(Principal queryFilter) { QueryFilter = queryFilter; }

        public Principal QueryFilter { get; set; }

        // Every principal of the filter's kind in its context (query by example: of the filter's
        // properties only IsSecurityGroup narrows the search).
        public PrincipalSearchResult<Principal> FindAll()
        {
            if (QueryFilter == null) throw new InvalidOperationException("A query filter must be set.");
            var group = QueryFilter as GroupPrincipal;
            return new PrincipalSearchResult<Principal>(Searching.All(QueryFilter.Context, group == null, group != null, group == null ? null : group.IsSecurityGroup));
        }

        public void Dispose() { }
    }

    public class PrincipalSearchResult<T> : IEnumerable<T>, IDisposable
    {
        readonly List<T> items;

        internal PrincipalSearchResult(IEnumerable<T> items) { this.items = items.ToList(); }

        public IEnumerator<T> GetEnumerator() { return items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return items.GetEnumerator(); }
        public void Dispose() { }
    }

    public class PrincipalCollection : IEnumerable<Principal>
    {
        readonly List<Principal> items;

        internal PrincipalCollection(List<Principal> items) { this.items = items; }

        public int Count { get { return items.Count; } }
        public IEnumerator<Principal> GetEnumerator() { return items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return items.GetEnumerator(); }
    }

    public class PrincipalValueCollection<T> : IEnumerable<T>
    {
        readonly List<T> items;

        internal PrincipalValueCollection(IEnumerable<T> items) { this.items = items.ToList(); }

        public int Count { get { return items.Count; } }
        public T this[int index] { get { return items[index]; } }
        public IEnumerator<T> GetEnumerator() { return items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return items.GetEnumerator(); }
    }
}
