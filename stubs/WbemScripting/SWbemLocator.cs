// Stand-in for the WMI scripting objects the suite creates with CreateObject("WbemScripting.SWbemLocator")
// and then uses late-bound: ConnectServer, ExecQuery, Get, Security_, the properties and methods of
// the objects, Associators_, Path_.Class. It answers through the System.Management stand-in; errors
// come as the COM errors the callers test (Err.Number), values that are null as DBNull.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Dynamic;
using System.Linq;
using System.Management;
using System.Reflection;
using System.Runtime.InteropServices;

namespace WbemScripting
{
    [ComVisible(true)]
    [ProgId("WbemScripting.SWbemLocator")]
    public class SWbemLocator
    {
        public SWbemServices ConnectServer(object strServer = null, object strNamespace = null, object strUser = null, object strPassword = null)
        {
            string server = Text(strServer);
            var scope = new ManagementScope(@"\\" + (server.Length == 0 ? "." : server) + @"\" + Text(strNamespace));
            scope.Options.Username = Text(strUser);
            scope.Options.Password = Text(strPassword);
            SWbem.Call(scope.Connect);
            return new SWbemServices(scope);
        }

        // An argument left out of a late-bound call arrives as Missing.
        static string Text(object value)
        {
            return value == null || value is Missing ? "" : value.ToString();
        }
    }

    public class SWbemSecurity
    {
        public int ImpersonationLevel { get; set; } = 3;
    }

    public class SWbemServices
    {
        readonly ManagementScope scope;

        internal SWbemServices(ManagementScope scope)
        {
            this.scope = scope;
        }

        public SWbemSecurity Security_ { get; } = new SWbemSecurity();

        public SWbemObjectSet ExecQuery(string strQuery)
        {
            return SWbem.Call(() => new SWbemObjectSet(new ManagementObjectSearcher(scope, new ObjectQuery(strQuery)).Get()));
        }

        // A class ("StdRegProv") or an instance ("Win32_Service.Name='x'").
        public SWbemObject Get(string strObjectPath)
        {
            return SWbem.Call(() =>
            {
                ManagementObject o = strObjectPath.IndexOfAny(new[] { '.', '=' }) < 0
                    ? new ManagementClass(scope, new ManagementPath(strObjectPath), null)
                    : new ManagementObject(strObjectPath) { Scope = scope };
                if (!(o is ManagementClass)) o.GetPropertyValue("__PATH");    // an instance that is not there fails here
                return new SWbemObject(o);
            });
        }
    }

    public class SWbemObjectSet : IEnumerable
    {
        readonly List<SWbemObject> items;

        internal SWbemObjectSet(ManagementObjectCollection collection)
        {
            items = collection.Cast<ManagementObject>().Select(o => new SWbemObject(o)).ToList();
        }

        public int Count { get { return items.Count; } }
        public SWbemObject ItemIndex(int lIndex) { return items[lIndex]; }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public class SWbemObjectPath
    {
        internal SWbemObjectPath(ManagementObject o)
        {
            Class = (string)o.GetPropertyValue("__CLASS");
        }

        public string Class { get; }
    }

    // One WMI object: its properties and methods are read and called by name.
    public class SWbemObject : DynamicObject
    {
        readonly ManagementObject o;

        internal SWbemObject(ManagementObject o)
        {
            this.o = o;
        }

        public SWbemObjectPath Path_ { get { return new SWbemObjectPath(o); } }

        public SWbemObjectSet Associators_(string strAssocClass = null, string strResultClass = null, string strResultRole = null, string strRole = null)
        {
            return SWbem.Call(() => new SWbemObjectSet(o.GetRelated(strResultClass, strAssocClass, null, null, strResultRole, strRole, false, null)));
        }

        public override bool TryGetMember(GetMemberBinder binder, out object result)
        {
            result = Property(binder.Name);
            return true;
        }

        // VB calls a property read without brackets, an array element read with the index, and a
        // method with its in-parameters followed by variables for its out-parameters.
        public override bool TryInvokeMember(InvokeMemberBinder binder, object[] args, out object result)
        {
            if (HasProperty(binder.Name))
            {
                result = Property(binder.Name);
                if (args.Length == 1) result = ((Array)result).GetValue(Convert.ToInt32(args[0]));
                return true;
            }
            result = SWbem.Call(() =>
            {
                ManagementBaseObject inParams = o.GetMethodParameters(binder.Name);
                List<PropertyData> ins = inParams.Properties.Cast<PropertyData>().ToList();
                for (int i = 0; i < ins.Count && i < args.Length; i++)
                    if (!(args[i] is Missing)) ins[i].Value = args[i];
                ManagementBaseObject outParams = o.InvokeMethod(binder.Name, inParams, null);
                List<PropertyData> outs = outParams.Properties.Cast<PropertyData>().Where(p => p.Name != "ReturnValue").ToList();
                for (int i = 0; i < outs.Count && ins.Count + i < args.Length; i++)
                    args[ins.Count + i] = outs[i].Value;
                return outParams["ReturnValue"];
            });
            return true;
        }

        bool HasProperty(string name)
        {
            return o.Properties.Cast<PropertyData>().Any(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
        }

        object Property(string name)
        {
            return SWbem.Call(() => o.GetPropertyValue(name) ?? DBNull.Value);
        }
    }

    static class SWbem
    {
        // WMI errors reach a script as COM errors carrying the WMI status.
        internal static T Call<T>(Func<T> f)
        {
            try
            {
                return f();
            }
            catch (ManagementException e)
            {
                throw new COMException(e.Message, (int)e.ErrorCode);
            }
        }

        internal static void Call(Action f)
        {
            Call(() => { f(); return 0; });
        }
    }
}
