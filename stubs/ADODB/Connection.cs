// Stand-in replacing COM ADODB/ADOX and the Jet engine (Microsoft.Jet.OLEDB.4.0) for running the
// suite under Mono, where there is no COM and no Jet. The suite's Access files (ARKMain.lst,
// HyperVMain.lst, *.ark, Test.mdb, ...) are SQLite databases here, opened through Mono.Data.Sqlite
// (Debian's mono-complete); ADOX.Catalog.Create makes them, and the Jet SQL the callers send is
// translated (JetSql.cs). Only the members the suite calls are here. A SQL Server connection
// string (sqloledb) fails as an unreachable server does.
//
// How callers find these classes: Mono's VB CreateObject("ADODB.Connection") (Interaction.CreateObject
// -> OnMono.TypeOfProgId) looks, in this order, at the assembly that calls CreateObject, then at every
// *.dll and *.exe in AppDomain.CurrentDomain.BaseDirectory and in the calling assembly's folder, and
// takes the first class whose ProgId (or full name) equals the name, ignoring case. It does not look
// at assemblies loaded from elsewhere. So a program needs ADODB.dll (this project) beside its exe or
// beside the dll that calls CreateObject: all programs build into out/, and a test project gets it in
// its output folder by a ProjectReference to stubs/ADODB/ADODB.csproj (directly, or through a part
// that references it). No type needs to be touched at start-up. Parts that name ADODB/ADOX/ADOR
// types early-bound (ADODB.ObjectStateEnum, ADOX.Catalog, ADOR.Recordset) reference the project.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using Mono.Data.Sqlite;

namespace ADODB
{
    [ProgId("ADODB.Connection"), ComVisible(true)]
    public class Connection
    {
        internal SqliteConnection Db;
        private bool inTrans;

        public string ConnectionString { get; set; } = "";
        public string Provider { get; set; } = "MSDASQL";
        public int State { get { return Db == null ? 0 : 1; } }

        internal static bool Given(object arg) { return arg != null && !(arg is Missing) && !(arg is DBNull); }

        public void Open(object ConnectionString = null, object UserID = null, object Password = null, int Options = -1)
        {
            if (Db != null) throw AdoErrors.Make(AdoErrors.ObjectOpen, "Operation is not allowed when the object is open.");
            if (Given(ConnectionString)) this.ConnectionString = ConnectionString.ToString();
            string source = Parse(this.ConnectionString, out string provider, out bool sqlServer);
            if (provider != null) Provider = provider;
            string p = Provider.ToLowerInvariant();
            if (sqlServer || p.StartsWith("sqloledb") || p.StartsWith("sqlncli") || p.StartsWith("msoledbsql"))
                throw AdoErrors.Make(AdoErrors.Fail, "[DBNETLIB][ConnectionOpen (Connect()).]SQL Server does not exist or access denied.");
            if (!p.StartsWith("microsoft.jet.oledb") && !p.StartsWith("microsoft.ace.oledb"))
                throw AdoErrors.Make(AdoErrors.NoProvider, "Provider cannot be found. It may not be properly installed.");
            string path = LocalPath(source);
            if (!File.Exists(path))
                throw AdoErrors.Make(AdoErrors.Fail, "Could not find file '" + source + "'.");
            if (!IsSqlite(path))
                throw AdoErrors.Make(AdoErrors.Fail, "Unrecognized database format '" + source + "'.");
            Db = OpenFile(path);
        }

        // Mono opens native libraries with RTLD_GLOBAL, and both the system libsqlite3 (Mono.Data.Sqlite)
        // and System.Data.SQLite's SQLite.Interop.dll export the sqlite3_* functions: in a process that
        // uses both, the one loaded second had its calls bound into the first ("bad parameter or other
        // API misuse", or a crash). Loaded first with RTLD_DEEPBIND, each keeps its calls to itself.
        [DllImport("libdl.so.2")]
        private static extern IntPtr dlopen(string file, int mode);

        static Connection()
        {
            const int RTLD_NOW = 2, RTLD_DEEPBIND = 8;
            string interop = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SQLite.Interop.dll");
            if (File.Exists(interop)) dlopen(interop, RTLD_NOW | RTLD_DEEPBIND);
            dlopen("libsqlite3.so.0", RTLD_NOW | RTLD_DEEPBIND);
        }

        internal static SqliteConnection OpenFile(string path)
        {
            var db = new SqliteConnection("Data Source=" + path + ";Version=3");
            db.Open();
            return db;
        }

        /// <summary>The Data Source of a connection string (the whole string when it has no keywords, as ADO takes it).</summary>
        internal static string Parse(string cs, out string provider, out bool sqlServer)
        {
            provider = null;
            sqlServer = false;
            if (!cs.Contains("=")) return cs.Trim();
            string source = "";
            foreach (string part in cs.Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq < 0) continue;
                string key = part.Substring(0, eq).Trim().ToLowerInvariant(), val = part.Substring(eq + 1).Trim().Trim('"');
                if (key == "provider") provider = val;
                else if (key == "data source" || key == "dbq") source = val;
                else if (key == "initial catalog" || key == "server" || key == "driver") sqlServer = true;
            }
            return source;
        }

        /// <summary>
        /// The file a Windows path names here: backslashes become slashes, a drive letter is dropped,
        /// and each part is matched without regard to case when it does not exist as written.
        /// </summary>
        internal static string LocalPath(string source)
        {
            string p = source.Replace('\\', '/');
            if (p.Length > 1 && p[1] == ':') p = p.Substring(2);
            if (File.Exists(p) || !p.StartsWith("/")) return p;
            string cur = "/";
            foreach (string part in p.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries))
            {
                string next = Path.Combine(cur, part);
                if (!File.Exists(next) && !Directory.Exists(next) && Directory.Exists(cur))
                    next = Directory.EnumerateFileSystemEntries(cur).FirstOrDefault(e => string.Equals(Path.GetFileName(e), part, StringComparison.OrdinalIgnoreCase)) ?? next;
                cur = next;
            }
            return cur;
        }

        private static bool IsSqlite(string path)
        {
            var head = new byte[16];
            using (var f = File.OpenRead(path))
                if (f.Read(head, 0, 16) < 16) return false;
            return System.Text.Encoding.ASCII.GetString(head) == "SQLite format 3\0";
        }

        public void Close()
        {
            if (Db == null) throw AdoErrors.Closed();
            Db.Close();
            Db = null;
            inTrans = false;
        }

        /// <summary>Starts a transaction: the statements and row updates on this connection until CommitTrans or RollbackTrans run in it.</summary>
        public int BeginTrans() { Run("BEGIN", null, null, false); inTrans = true; return 1; }

        public void CommitTrans() { Run("COMMIT", null, null, false); inTrans = false; }

        public void RollbackTrans() { Run("ROLLBACK", null, null, false); inTrans = false; }

        public Recordset Execute(string CommandText, [Optional] ref object RecordsAffected, int Options = -1)
        {
            return Execute(CommandText, null, ref RecordsAffected, Options);
        }

        internal Recordset Execute(string sql, IList<object> args, ref object recordsAffected, int options)
        {
            var rs = new Recordset();
            int n = Run(sql, args, rs, false);
            if (Given(recordsAffected)) recordsAffected = n;
            if (options != -1 && (options & 128) != 0) return null;   // adExecuteNoRecords
            if (rs.State == 1)
            {
                rs.Source = sql;
                rs.ActiveConnection = this;
            }
            return rs;
        }

        /// <summary>Runs a Jet statement; rows it returns are loaded into the recordset given.</summary>
        internal int Run(string sql, IList<object> args, Recordset into, bool updatable)
        {
            if (Db == null) throw AdoErrors.Unusable();
            SqliteTransaction tx = null;
            try
            {
                List<string> statements = JetSql.Translate(sql, Db);
                string table = null;
                if (into != null && updatable && statements.Count == 1)
                    statements[0] = JetSql.WithRowid(statements[0], out table) ?? statements[0];
                if (statements.Count > 1 && !inTrans) tx = Db.BeginTransaction();
                int affected = 0;
                foreach (string statement in statements)
                {
                    using (var cmd = Db.CreateCommand())
                    {
                        cmd.CommandText = statement;
                        cmd.Transaction = tx;
                        foreach (object a in args ?? new object[0])
                            cmd.Parameters.Add(new SqliteParameter { Value = JetValue.ToStorage(a) });
                        using (var r = cmd.ExecuteReader())
                        {
                            if (r.FieldCount > 0 && into != null) into.Load(this, r, table);
                            else affected += Math.Max(0, r.RecordsAffected);
                        }
                    }
                }
                if (tx != null) tx.Commit();
                return affected;
            }
            catch (SqliteException ex)
            {
                if (tx != null) tx.Rollback();
                throw AdoErrors.FromSqlite(ex);
            }
        }
    }
}
