// Stand-in replacing COM ADODB/ADOX and the Jet engine for running under Mono (see Connection.cs).
// A Recordset holds the rows of its query in memory (as a client cursor does). AddNew/Update write
// through to the table of a plain one-table SELECT, by the row's SQLite rowid. Late-bound callers
// read rs("col"), rs!col, rs.Fields("col").Value, rs.Fields(0), rs.Item("col"): the default
// members are the C# indexers (DefaultMember "Item"). A Field used without .Value (rs("col") = "x",
// CStr(rs("col"))) converts and compares as its value, as the COM default property does.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using Mono.Data.Sqlite;
using VbOps = Microsoft.VisualBasic.CompilerServices.Operators;

namespace ADODB
{
    [ProgId("ADODB.Recordset"), ComVisible(true)]
    public class Recordset : ADOR.Recordset
    {
        internal sealed class Col { public string Name; public Kind Kind; }

        internal List<Col> Cols;
        private List<object[]> rows;
        private List<long> rowids;
        private int pos, before;
        private int edit;            // 0 none, 1 editing the current row, 2 adding a row
        private object[] original;
        private bool[] dirty;
        private string table;
        private Connection conn;
        private object activeConnection;
        private bool ownConnection;
        private Fields fields;

        public int CursorType { get; set; } = (int)CursorTypeEnum.adOpenForwardOnly;
        public int LockType { get; set; } = (int)LockTypeEnum.adLockReadOnly;
        public int CursorLocation { get; set; } = (int)CursorLocationEnum.adUseServer;
        public object Source { get; set; } = "";
        public int State { get { return Cols == null ? 0 : 1; } }

        public object ActiveConnection
        {
            get { return activeConnection; }
            set { activeConnection = Connection.Given(value) ? value : null; }
        }

        public void Open(object Source = null, object ActiveConnection = null, int CursorType = -1, int LockType = -1, int Options = -1)
        {
            if (State == 1) throw AdoErrors.Make(AdoErrors.ObjectOpen, "Operation is not allowed when the object is open.");
            if (Connection.Given(Source)) this.Source = Source;
            if (Connection.Given(ActiveConnection)) this.ActiveConnection = ActiveConnection;
            if (CursorType != -1) this.CursorType = CursorType;
            if (LockType != -1) this.LockType = LockType;
            conn = activeConnection as Connection;
            ownConnection = conn == null && activeConnection is string;
            if (ownConnection)
            {
                conn = new Connection();
                conn.Open(activeConnection);
            }
            if (conn == null) throw AdoErrors.Unusable();
            string sql = this.Source.ToString().Trim();
            if ((sql.IndexOf(' ') < 0 && !sql.StartsWith("select", StringComparison.OrdinalIgnoreCase)) || (sql.StartsWith("[") && sql.IndexOf(']') == sql.Length - 1))
                sql = "SELECT * FROM [" + JetSql.Bare(sql) + "]";   // a table name
            try
            {
                conn.Run(sql, null, this, this.LockType != (int)LockTypeEnum.adLockReadOnly);
            }
            catch
            {
                if (ownConnection) conn.Close();
                throw;
            }
        }

        internal void Load(Connection c, SqliteDataReader r, string updatableTable)
        {
            conn = c;
            table = updatableTable;
            Cols = new List<Col>();
            var ordinals = new List<int>();
            int rowidAt = -1;
            for (int i = 0; i < r.FieldCount; i++)
            {
                if (r.GetName(i) == JetSql.RowidColumn) { rowidAt = i; continue; }
                Cols.Add(new Col { Name = r.GetName(i), Kind = JetValue.KindOf(r.GetDataTypeName(i)) });
                ordinals.Add(i);
            }
            if (rowidAt < 0) table = null;
            rows = new List<object[]>();
            rowids = new List<long>();
            while (r.Read())
            {
                var row = new object[Cols.Count];
                for (int j = 0; j < row.Length; j++) row[j] = JetValue.Read(r, ordinals[j], Cols[j].Kind);
                rows.Add(row);
                rowids.Add(rowidAt < 0 || r.IsDBNull(rowidAt) ? 0 : r.GetInt64(rowidAt));
            }
            pos = 0;
            edit = 0;
            fields = new Fields(this);
        }

        private void CheckOpen() { if (State == 0) throw AdoErrors.Closed(); }

        public bool EOF { get { CheckOpen(); return pos >= rows.Count; } }
        public bool BOF { get { CheckOpen(); return pos < 0 || rows.Count == 0; } }

        /// <summary>-1 for a forward-only server cursor, as ADO gives; the count otherwise.</summary>
        public int RecordCount
        {
            get
            {
                CheckOpen();
                return CursorLocation == (int)CursorLocationEnum.adUseServer && CursorType == (int)CursorTypeEnum.adOpenForwardOnly ? -1 : rows.Count;
            }
        }

        public Fields Fields { get { CheckOpen(); return fields; } }
        ADOR.Fields ADOR.Recordset.Fields { get { return Fields; } }

        public object this[object Index]
        {
            get { return Fields[Index]; }
            set { Fields[Index].Value = value; }
        }

        internal object GetValue(int col)
        {
            CheckOpen();
            if (pos < 0 || pos >= rows.Count) throw AdoErrors.NoRecord();
            return rows[pos][col];
        }

        internal void SetValue(int col, object value)
        {
            CheckOpen();
            if (table == null || LockType == (int)LockTypeEnum.adLockReadOnly) throw AdoErrors.ReadOnly();
            if (pos < 0 || pos >= rows.Count) throw AdoErrors.NoRecord();
            object v = JetValue.Assign(value, Cols[col].Kind);
            if (edit == 0)
            {
                edit = 1;
                original = (object[])rows[pos].Clone();
                dirty = new bool[Cols.Count];
            }
            rows[pos][col] = v;
            dirty[col] = true;
        }

        public void MoveNext()
        {
            CheckOpen();
            if (pos >= rows.Count) throw AdoErrors.NoRecord();
            if (edit != 0) Update();
            pos++;
        }

        public void AddNew()
        {
            CheckOpen();
            if (table == null || LockType == (int)LockTypeEnum.adLockReadOnly) throw AdoErrors.ReadOnly();
            if (edit != 0) Update();
            before = pos;
            rows.Add(Enumerable.Repeat((object)DBNull.Value, Cols.Count).ToArray());
            rowids.Add(0);
            pos = rows.Count - 1;
            edit = 2;
            dirty = new bool[Cols.Count];
        }

        /// <summary>Writes the pending new or changed row to the table.</summary>
        public void Update()
        {
            CheckOpen();
            if (edit == 0) return;
            if (conn == null || conn.Db == null) throw AdoErrors.Unusable();
            var set = Enumerable.Range(0, Cols.Count).Where(i => dirty[i]).ToList();
            var args = set.Select(i => (object)rows[pos][i]).ToList();
            string sql;
            if (edit == 2)
                sql = set.Count == 0 ? "INSERT INTO [" + table + "] DEFAULT VALUES"
                    : "INSERT INTO [" + table + "] (" + string.Join(", ", set.Select(i => "[" + Cols[i].Name + "]")) + ") VALUES (" + string.Join(", ", set.Select(i => "?")) + ")";
            else
            {
                sql = "UPDATE [" + table + "] SET " + string.Join(", ", set.Select(i => "[" + Cols[i].Name + "] = ?")) + " WHERE rowid = ?";
                args.Add(rowids[pos]);
            }
            try
            {
                using (var cmd = conn.Db.CreateCommand())
                {
                    cmd.CommandText = sql;
                    foreach (object a in args) cmd.Parameters.Add(new SqliteParameter { Value = JetValue.ToStorage(a) });
                    cmd.ExecuteNonQuery();
                }
                if (edit == 2) Reread();
            }
            catch (SqliteException ex)
            {
                throw AdoErrors.FromSqlite(ex);
            }
            edit = 0;
        }

        /// <summary>After an insert: the new row as stored, with its AutoNumber and defaults.</summary>
        private void Reread()
        {
            using (var cmd = conn.Db.CreateCommand())
            {
                cmd.CommandText = "SELECT *, rowid AS " + JetSql.RowidColumn + " FROM [" + table + "] WHERE rowid = last_insert_rowid()";
                using (var r = cmd.ExecuteReader())
                {
                    if (!r.Read()) return;
                    for (int i = 0; i < r.FieldCount; i++)
                    {
                        string name = r.GetName(i);
                        if (name == JetSql.RowidColumn) { rowids[pos] = r.GetInt64(i); continue; }
                        int c = Cols.FindIndex(x => string.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase));
                        if (c >= 0) rows[pos][c] = JetValue.Read(r, i, Cols[c].Kind);
                    }
                }
            }
        }

        public void CancelUpdate()
        {
            CheckOpen();
            if (edit == 2)
            {
                rows.RemoveAt(rows.Count - 1);
                rowids.RemoveAt(rowids.Count - 1);
                pos = before;
            }
            else if (edit == 1) rows[pos] = original;
            edit = 0;
        }

        public void Requery(int Options = -1)
        {
            CheckOpen();
            Cols = null;
            if (ownConnection) conn.Close();
            Open();
        }

        public void Close()
        {
            CheckOpen();
            if (edit != 0) throw AdoErrors.Make(AdoErrors.NotInContext, "Operation is not allowed in this context.");
            Cols = null;
            rows = null;
            if (ownConnection && conn.State == 1) conn.Close();
            ownConnection = false;
        }

        bool ADOR.Recordset.EOF { get { return EOF; } }
        void ADOR.Recordset.MoveNext() { MoveNext(); }
    }

    public class Fields : ADOR.Fields, IEnumerable
    {
        private readonly List<Field> list;

        internal Fields(Recordset rs)
        {
            list = Enumerable.Range(0, rs.Cols.Count).Select(i => new Field(rs, i)).ToList();
        }

        public int Count { get { return list.Count; } }

        public Field this[object Index]
        {
            get
            {
                if (Index is Field f) Index = f.Value;
                if (Index is string)
                {
                    Field hit = list.FirstOrDefault(x => string.Equals(x.Name, (string)Index, StringComparison.OrdinalIgnoreCase));
                    if ((object)hit != null) return hit;
                }
                else if (Index is IConvertible && !(Index is DBNull))
                {
                    int i = Convert.ToInt32(Index);
                    if (i >= 0 && i < list.Count) return list[i];
                }
                throw AdoErrors.NotFound();
            }
        }

        ADOR.Field ADOR.Fields.this[object Index] { get { return this[Index]; } }

        public IEnumerator GetEnumerator() { return list.GetEnumerator(); }
    }

    /// <summary>
    /// One column of the current row. IConvertible and the operators let VB use a Field where its
    /// value is meant, as COM's default property allows.
    /// </summary>
    public sealed class Field : ADOR.Field, IConvertible
    {
        private readonly Recordset rs;
        private readonly int col;

        internal Field(Recordset rs, int col) { this.rs = rs; this.col = col; }

        public string Name { get { return rs.Cols[col].Name; } }
        public object Value { get { return rs.GetValue(col); } set { rs.SetValue(col, value); } }

        public static object operator ==(Field a, object b) { return VbOps.CompareObjectEqual(a.Value, b, false); }
        public static object operator !=(Field a, object b) { return VbOps.CompareObjectNotEqual(a.Value, b, false); }
        public static object operator ==(object a, Field b) { return VbOps.CompareObjectEqual(a, b.Value, false); }
        public static object operator !=(object a, Field b) { return VbOps.CompareObjectNotEqual(a, b.Value, false); }
        public static object operator ==(Field a, Field b) { return VbOps.CompareObjectEqual(a.Value, b.Value, false); }
        public static object operator !=(Field a, Field b) { return VbOps.CompareObjectNotEqual(a.Value, b.Value, false); }
        public static object operator <(Field a, object b) { return VbOps.CompareObjectLess(a.Value, b, false); }
        public static object operator >(Field a, object b) { return VbOps.CompareObjectGreater(a.Value, b, false); }
        public static object operator <=(Field a, object b) { return VbOps.CompareObjectLessEqual(a.Value, b, false); }
        public static object operator >=(Field a, object b) { return VbOps.CompareObjectGreaterEqual(a.Value, b, false); }
        public static object operator +(Field a, object b) { return VbOps.AddObject(a.Value, b); }
        public static object operator -(Field a, object b) { return VbOps.SubtractObject(a.Value, b); }
        public override bool Equals(object obj) { return ReferenceEquals(this, obj); }
        public override int GetHashCode() { return base.GetHashCode(); }

        private IConvertible V { get { return (IConvertible)Value; } }
        public TypeCode GetTypeCode() { return Convert.GetTypeCode(Value); }
        public bool ToBoolean(IFormatProvider p) { return V.ToBoolean(p); }
        public byte ToByte(IFormatProvider p) { return V.ToByte(p); }
        public char ToChar(IFormatProvider p) { return V.ToChar(p); }
        public DateTime ToDateTime(IFormatProvider p) { return V.ToDateTime(p); }
        public decimal ToDecimal(IFormatProvider p) { return V.ToDecimal(p); }
        public double ToDouble(IFormatProvider p) { return V.ToDouble(p); }
        public short ToInt16(IFormatProvider p) { return V.ToInt16(p); }
        public int ToInt32(IFormatProvider p) { return V.ToInt32(p); }
        public long ToInt64(IFormatProvider p) { return V.ToInt64(p); }
        public sbyte ToSByte(IFormatProvider p) { return V.ToSByte(p); }
        public float ToSingle(IFormatProvider p) { return V.ToSingle(p); }
        public string ToString(IFormatProvider p) { return V.ToString(p); }
        public object ToType(Type t, IFormatProvider p) { return V.ToType(t, p); }
        public ushort ToUInt16(IFormatProvider p) { return V.ToUInt16(p); }
        public uint ToUInt32(IFormatProvider p) { return V.ToUInt32(p); }
        public ulong ToUInt64(IFormatProvider p) { return V.ToUInt64(p); }
    }
}
