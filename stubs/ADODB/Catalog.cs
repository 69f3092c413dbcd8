// Stand-in replacing COM ADODB/ADOX and the Jet engine for running under Mono (see Connection.cs).
// ADOX.Catalog creates a database file (an empty SQLite database) and lists its tables; a
// Table's Type is "TABLE" for the suite's tables, as ADOX reports a Jet user table.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace ADOX
{
    [ProgId("ADOX.Catalog"), ComVisible(true)]
    public class Catalog
    {
        private ADODB.Connection conn;

        /// <summary>A Connection, or a connection string that is opened.</summary>
        public object ActiveConnection
        {
            get { return conn; }
            set
            {
                conn = value as ADODB.Connection;
                if (conn == null && value is string)
                {
                    conn = new ADODB.Connection();
                    conn.Open(value);
                }
            }
        }

        /// <summary>Creates the database the Jet connection string names; it must not exist yet.</summary>
        public object Create(string ConnectString)
        {
            string source = ADODB.Connection.Parse(ConnectString, out string provider, out bool sqlServer);
            string p = (provider ?? "").ToLowerInvariant();
            if (sqlServer || !(p.StartsWith("microsoft.jet.oledb") || p.StartsWith("microsoft.ace.oledb")))
                throw ADODB.AdoErrors.Make(ADODB.AdoErrors.NoProvider, "Provider cannot be found. It may not be properly installed.");
            string path = ADODB.Connection.LocalPath(source);
            if (File.Exists(path))
                throw ADODB.AdoErrors.Make(ADODB.AdoErrors.DatabaseExists, "Database already exists.");
            string dir = Path.GetDirectoryName(Path.GetFullPath(path));
            if (!Directory.Exists(dir))
                throw ADODB.AdoErrors.Make(ADODB.AdoErrors.Fail, "'" + source + "' is not a valid path.");
            using (var db = ADODB.Connection.OpenFile(path))
            using (var cmd = db.CreateCommand())
            {
                cmd.CommandText = "PRAGMA user_version = 1";   // writes the file's header
                cmd.ExecuteNonQuery();
            }
            ActiveConnection = ConnectString;
            return conn;
        }

        public Tables Tables
        {
            get
            {
                if (conn == null || conn.State == 0) throw ADODB.AdoErrors.Closed();
                var list = new Tables();
                using (var cmd = conn.Db.CreateCommand())
                {
                    cmd.CommandText = "SELECT name, type FROM sqlite_master WHERE type IN ('table', 'view') ORDER BY name";
                    using (var r = cmd.ExecuteReader())
                        while (r.Read())
                        {
                            string name = r.GetString(0);
                            string type = name.StartsWith("sqlite_") ? "SYSTEM TABLE" : r.GetString(1).ToUpperInvariant();
                            list.Add(new Table { Name = name, Type = type });
                        }
                }
                return list;
            }
        }
    }

    [ProgId("ADOX.Table"), ComVisible(true)]
    public class Table
    {
        public string Name { get; set; }
        public string Type { get; internal set; } = "TABLE";
    }

    public class Tables : IEnumerable
    {
        private readonly List<Table> list = new List<Table>();
        internal void Add(Table t) { list.Add(t); }
        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }
}
