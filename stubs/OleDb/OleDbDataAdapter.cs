// Stand-in for the .NET OLE DB provider (System.Data.OleDb) with the Jet provider
// (Microsoft.Jet.OLEDB.4.0), for running the suite under Mono, whose System.Data.OleDb throws
// NotImplementedException. Only what the callers use is here: a data adapter filling a DataTable
// from a SELECT, its select command with parameters, and the command builder. The work is handed
// on to the ADODB stand-in (stubs/ADODB), which opens the suite's Access files (SQLite here) and
// translates the Jet SQL.
//
// The types live in the namespace "OleDb": VB callers reach them with "Imports OleDb", and the
// qualified "OleDb.OleDbDataAdapter" that the code writes (through "Imports System.Data") finds this
// top-level namespace first.
//
// Parameters: Jet binds them by position; a name such as @HostName in the SQL is an unknown
// identifier that Jet takes as a parameter. Each such name (and "?") becomes a "?" bound, in order,
// to the Parameters collection.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Text;

namespace OleDb
{
    public sealed class OleDbDataAdapter : DbDataAdapter
    {
        public OleDbDataAdapter(string selectCommandText, string selectConnectionString)
        {
            SelectCommand = new OleDbCommand(selectCommandText, selectConnectionString);
        }

        public OleDbDataAdapter(string selectCommandText, OleDbConnection selectConnection)
        {
            SelectCommand = new OleDbCommand(selectCommandText, selectConnection);
        }

        public new OleDbCommand SelectCommand
        {
            get { return (OleDbCommand)base.SelectCommand; }
            set { base.SelectCommand = value; }
        }

        /// <summary>Adds the rows of the select to the table (its columns first, when it has none).</summary>
        public new int Fill(DataTable dataTable)
        {
            var cn = new ADODB.Connection();
            cn.Open(SelectCommand.ConnectionString);
            try
            {
                var cmd = new ADODB.Command { ActiveConnection = cn, CommandText = SelectCommand.JetText() };
                foreach (DbParameter p in SelectCommand.Parameters)
                    cmd.Parameters.Append(cmd.CreateParameter(p.ParameterName, 0, 1, 0, p.Value));
                object affected = null;
                ADODB.Recordset rs = cmd.Execute(ref affected);
                int count = 0;
                if (dataTable.Columns.Count == 0)
                    foreach (ADODB.Field f in rs.Fields)
                        dataTable.Columns.Add(f.Name, typeof(object));
                while (!rs.EOF)
                {
                    DataRow row = dataTable.NewRow();
                    foreach (ADODB.Field f in rs.Fields)
                        if (dataTable.Columns.Contains(f.Name)) row[f.Name] = f.Value ?? DBNull.Value;
                    dataTable.Rows.Add(row);
                    count++;
                    rs.MoveNext();
                }
                rs.Close();
                return count;
            }
            finally
            {
                cn.Close();
            }
        }

        /// <summary>Adds the rows of the select to the data set's table of that name (made when missing).</summary>
        public new int Fill(DataSet dataSet, string srcTable)
        {
            DataTable table = dataSet.Tables.Contains(srcTable) ? dataSet.Tables[srcTable] : dataSet.Tables.Add(srcTable);
            return Fill(table);
        }
    }

    public sealed class OleDbConnection : DbConnection
    {
        private ConnectionState state = ConnectionState.Closed;
        public OleDbConnection() { }
        public OleDbConnection(string connectionString) { ConnectionString = connectionString; }
        public override string ConnectionString { get; set; }
        public override string Database { get { return ""; } }
        public override string DataSource { get { return ConnectionString; } }
        public override string ServerVersion { get { return ""; } }
        public override ConnectionState State { get { return state; } }
        public override void ChangeDatabase(string databaseName) { }
        public override void Open() { var cn = new ADODB.Connection(); cn.Open(ConnectionString); cn.Close(); state = ConnectionState.Open; }
        public override void Close() { state = ConnectionState.Closed; }
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) { throw new NotSupportedException(); }
        protected override DbCommand CreateDbCommand() { return new OleDbCommand { Connection = this }; }

        /// <summary>"Tables": a row (TABLE_NAME, TABLE_TYPE) for each table of the database, read through ADOX.</summary>
        public override DataTable GetSchema(string collectionName)
        {
            if (!string.Equals(collectionName, "Tables", StringComparison.OrdinalIgnoreCase)) throw new NotSupportedException(collectionName);
            var table = new DataTable("Tables");
            table.Columns.Add("TABLE_NAME", typeof(string));
            table.Columns.Add("TABLE_TYPE", typeof(string));
            var cat = new ADOX.Catalog { ActiveConnection = ConnectionString };
            foreach (ADOX.Table t in cat.Tables) table.Rows.Add(t.Name, t.Type);
            return table;
        }
    }

    /// <summary>A forward-only reader over the rows a command read.</summary>
    public sealed class OleDbDataReader : DbDataReader
    {
        private readonly DataTableReader r;
        public OleDbDataReader(DataTable table) { r = table.CreateDataReader(); }
        public override object this[int ordinal] { get { return r[ordinal]; } }
        public override object this[string name] { get { return r[name]; } }
        public override int Depth { get { return 0; } }
        public override int FieldCount { get { return r.FieldCount; } }
        public override bool HasRows { get { return r.HasRows; } }
        public override bool IsClosed { get { return r.IsClosed; } }
        public override int RecordsAffected { get { return -1; } }
        public override bool GetBoolean(int ordinal) { return r.GetBoolean(ordinal); }
        public override byte GetByte(int ordinal) { return r.GetByte(ordinal); }
        public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length) { return r.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length); }
        public override char GetChar(int ordinal) { return r.GetChar(ordinal); }
        public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length) { return r.GetChars(ordinal, dataOffset, buffer, bufferOffset, length); }
        public override string GetDataTypeName(int ordinal) { return r.GetDataTypeName(ordinal); }
        public override DateTime GetDateTime(int ordinal) { return r.GetDateTime(ordinal); }
        public override decimal GetDecimal(int ordinal) { return r.GetDecimal(ordinal); }
        public override double GetDouble(int ordinal) { return r.GetDouble(ordinal); }
        public override IEnumerator GetEnumerator() { return r.GetEnumerator(); }
        public override Type GetFieldType(int ordinal) { return r.GetFieldType(ordinal); }
        public override float GetFloat(int ordinal) { return r.GetFloat(ordinal); }
        public override Guid GetGuid(int ordinal) { return r.GetGuid(ordinal); }
        public override short GetInt16(int ordinal) { return r.GetInt16(ordinal); }
        public override int GetInt32(int ordinal) { return r.GetInt32(ordinal); }
        public override long GetInt64(int ordinal) { return r.GetInt64(ordinal); }
        public override string GetName(int ordinal) { return r.GetName(ordinal); }
        public override int GetOrdinal(string name) { return r.GetOrdinal(name); }
        public override string GetString(int ordinal) { return r.GetString(ordinal); }
        public override object GetValue(int ordinal) { return r.GetValue(ordinal); }
        public override int GetValues(object[] values) { return r.GetValues(values); }
        public override bool IsDBNull(int ordinal) { return r.IsDBNull(ordinal); }
        public override bool NextResult() { return r.NextResult(); }
        public override bool Read() { return r.Read(); }
        public override void Close() { r.Close(); }
        public override DataTable GetSchemaTable() { return r.GetSchemaTable(); }
    }

    public sealed class OleDbCommandBuilder : DbCommandBuilder
    {
        public OleDbCommandBuilder(OleDbDataAdapter adapter) { DataAdapter = adapter; }

        protected override void ApplyParameterInfo(DbParameter parameter, DataRow row, StatementType statementType, bool whereClause) { }
        protected override string GetParameterName(int parameterOrdinal) { return "?"; }
        protected override string GetParameterName(string parameterName) { return "?"; }
        protected override string GetParameterPlaceholder(int parameterOrdinal) { return "?"; }
        protected override void SetRowUpdatingHandler(DbDataAdapter adapter) { }
    }

    public sealed class OleDbCommand : DbCommand
    {
        private readonly OleDbParameterCollection parameters = new OleDbParameterCollection();

        public OleDbCommand() { }

        public OleDbCommand(string commandText, string connectionString)
        {
            CommandText = commandText;
            ConnectionString = connectionString;
        }

        public OleDbCommand(string commandText, OleDbConnection connection)
        {
            CommandText = commandText;
            Connection = connection;
        }

        private string connectionString;
        public string ConnectionString { get { return connectionString ?? Connection?.ConnectionString; } private set { connectionString = value; } }
        public new OleDbConnection Connection { get { return (OleDbConnection)DbConnection; } set { DbConnection = value; } }
        public new OleDbParameterCollection Parameters { get { return parameters; } }
        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; }
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbConnection DbConnection { get; set; }
        protected override DbTransaction DbTransaction { get; set; }
        protected override DbParameterCollection DbParameterCollection { get { return parameters; } }
        protected override DbParameter CreateDbParameter() { return new OleDbParameter(); }
        public override void Cancel() { }
        public override void Prepare() { }
        public override int ExecuteNonQuery() { throw new NotSupportedException(); }
        /// <summary>The first column of the first row of the select (null when there is none).</summary>
        public override object ExecuteScalar()
        {
            using (DbDataReader r = ExecuteDbDataReader(CommandBehavior.Default))
                return r.Read() && r.FieldCount > 0 ? r.GetValue(0) : null;
        }
        public new OleDbDataReader ExecuteReader() { return (OleDbDataReader)ExecuteDbDataReader(CommandBehavior.Default); }

        /// <summary>The rows of the select, read through the command's open connection.</summary>
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            var table = new DataTable();
            var adapter = new OleDbDataAdapter(CommandText, ConnectionString);
            foreach (DbParameter p in parameters) adapter.SelectCommand.Parameters.Add(p);
            adapter.Fill(table);
            return new OleDbDataReader(table);
        }

        /// <summary>The SQL with each parameter name (@Name) written as Jet's positional "?".</summary>
        internal string JetText()
        {
            var sb = new StringBuilder();
            string sql = CommandText;
            char quote = '\0';
            for (int i = 0; i < sql.Length; i++)
            {
                char c = sql[i];
                if (quote != '\0') { if (c == quote) quote = '\0'; sb.Append(c); continue; }
                if (c == '\'' || c == '"') quote = c;
                else if (c == '[') quote = ']';
                else if (c == '@')
                {
                    int j = i + 1;
                    while (j < sql.Length && (char.IsLetterOrDigit(sql[j]) || sql[j] == '_')) j++;
                    sb.Append('?');
                    i = j - 1;
                    continue;
                }
                sb.Append(c);
            }
            return sb.ToString();
        }
    }

    public sealed class OleDbParameter : DbParameter
    {
        public override DbType DbType { get; set; } = DbType.String;
        public override ParameterDirection Direction { get; set; } = ParameterDirection.Input;
        public override bool IsNullable { get; set; }
        public override string ParameterName { get; set; } = "";
        public override int Size { get; set; }
        public override string SourceColumn { get; set; } = "";
        public override bool SourceColumnNullMapping { get; set; }
        public override object Value { get; set; }
        public override void ResetDbType() { DbType = DbType.String; }
    }

    public sealed class OleDbParameterCollection : DbParameterCollection
    {
        private readonly List<DbParameter> list = new List<DbParameter>();

        public OleDbParameter AddWithValue(string parameterName, object value)
        {
            var p = new OleDbParameter { ParameterName = parameterName, Value = value };
            list.Add(p);
            return p;
        }

        public override int Count { get { return list.Count; } }
        public override object SyncRoot { get { return list; } }
        public override int Add(object value) { list.Add((DbParameter)value); return list.Count - 1; }
        public override void AddRange(Array values) { foreach (object v in values) Add(v); }
        public override void Clear() { list.Clear(); }
        public override bool Contains(object value) { return list.Contains((DbParameter)value); }
        public override bool Contains(string value) { return IndexOf(value) >= 0; }
        public override void CopyTo(Array array, int index) { ((ICollection)list).CopyTo(array, index); }
        public override IEnumerator GetEnumerator() { return list.GetEnumerator(); }
        public override int IndexOf(object value) { return list.IndexOf((DbParameter)value); }
        public override int IndexOf(string parameterName) { return list.FindIndex(p => p.ParameterName == parameterName); }
        public override void Insert(int index, object value) { list.Insert(index, (DbParameter)value); }
        public override void Remove(object value) { list.Remove((DbParameter)value); }
        public override void RemoveAt(int index) { list.RemoveAt(index); }
        public override void RemoveAt(string parameterName) { list.RemoveAt(IndexOf(parameterName)); }
        protected override DbParameter GetParameter(int index) { return list[index]; }
        protected override DbParameter GetParameter(string parameterName) { return list[IndexOf(parameterName)]; }
        protected override void SetParameter(int index, DbParameter value) { list[index] = value; }
        protected override void SetParameter(string parameterName, DbParameter value) { list[IndexOf(parameterName)] = value; }
    }
}
