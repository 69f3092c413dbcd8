// Stand-in replacing COM ADODB/ADOX and the Jet engine for running under Mono (see Connection.cs).
// This file turns the Jet SQL the suite sends into SQLite SQL: #date# literals, "strings", True/False,
// & concatenation, LCase/UCase/Len/Mid/Nz/Now()/Date(), Jet column types in CREATE TABLE and
// ALTER TABLE ADD, ALTER TABLE ... ALTER COLUMN (the table is rebuilt with the new type).
// Brackets, LIKE with % and _, IN/EXISTS subqueries and the rest are the same in both dialects.
// Text compares without regard to case, as in Jet: text columns and compared string literals are COLLATE NOCASE.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using Mono.Data.Sqlite;

namespace ADODB
{
    internal static class JetSql
    {
        internal const string RowidColumn = "__ado_rowid";

        internal sealed class Tok
        {
            public string T;
            public char K;   // w space, s string, b [name], i word, n number, d date, p punctuation
            public Tok(string t, char k) { T = t; K = k; }
            public string L { get { return T.ToLowerInvariant(); } }
        }

        internal static List<Tok> Lex(string sql)
        {
            var toks = new List<Tok>();
            int i = 0, n = sql.Length;
            while (i < n)
            {
                char c = sql[i];
                int j = i + 1;
                if (char.IsWhiteSpace(c))
                {
                    while (j < n && char.IsWhiteSpace(sql[j])) j++;
                    toks.Add(new Tok(sql.Substring(i, j - i), 'w'));
                }
                else if (c == '\'' || c == '"')
                {
                    var sb = new StringBuilder();
                    while (j < n && !(sql[j] == c && (j + 1 >= n || sql[j + 1] != c)))
                    {
                        sb.Append(sql[j]);
                        if (sql[j] == c) j++;
                        j++;
                    }
                    j = Math.Min(j + 1, n);
                    toks.Add(new Tok(Quote(sb.ToString()), 's'));
                }
                else if (c == '[')
                {
                    j = sql.IndexOf(']', i);
                    j = j < 0 ? n : j + 1;
                    toks.Add(new Tok(sql.Substring(i, j - i), 'b'));
                }
                else if (c == '#' && sql.IndexOf('#', i + 1) > i)
                {
                    int e = sql.IndexOf('#', i + 1);
                    DateTime d;
                    if (TryDate(sql.Substring(i + 1, e - i - 1), out d))
                    {
                        toks.Add(new Tok(Quote(JetValue.DateText(d)), 'd'));
                        j = e + 1;
                    }
                    else toks.Add(new Tok("#", 'p'));
                }
                else if (char.IsLetter(c) || c == '_')
                {
                    while (j < n && (char.IsLetterOrDigit(sql[j]) || sql[j] == '_' || sql[j] == '$')) j++;
                    toks.Add(new Tok(sql.Substring(i, j - i), 'i'));
                }
                else if (char.IsDigit(c) || (c == '.' && j < n && char.IsDigit(sql[j])))
                {
                    while (j < n && (char.IsDigit(sql[j]) || sql[j] == '.')) j++;
                    toks.Add(new Tok(sql.Substring(i, j - i), 'n'));
                }
                else
                {
                    string two = j < n ? sql.Substring(i, 2) : "";
                    if (two == "<>" || two == "<=" || two == ">=" || two == "||" || two == "!=") j++;
                    toks.Add(new Tok(sql.Substring(i, j - i), 'p'));
                }
                i = j;
            }
            return toks;
        }

        internal static string Quote(string s) { return "'" + s.Replace("'", "''") + "'"; }

        private static bool TryDate(string s, out DateTime d)
        {
            return DateTime.TryParse(s, CultureInfo.GetCultureInfo("en-US"), DateTimeStyles.AllowWhiteSpaces, out d);
        }

        private static string Join(IEnumerable<Tok> toks) { return string.Concat(toks.Select(t => t.T)); }

        private static List<Tok> Sig(IEnumerable<Tok> toks) { return toks.Where(t => t.K != 'w').ToList(); }

        /// <summary>Name without brackets, for comparing and looking up.</summary>
        internal static string Bare(string name) { return name.Trim().TrimStart('[').TrimEnd(']'); }

        /// <summary>Translates one Jet statement into the SQLite statements that do the same.</summary>
        internal static List<string> Translate(string sql, SqliteConnection db)
        {
            var toks = Lex(sql.Trim().TrimEnd(';'));
            var sig = Sig(toks);
            if (sig.Count > 2 && sig[0].L == "create" && sig[1].L == "table")
                return new List<string> { CreateTable(toks) };
            if (sig.Count > 4 && sig[0].L == "alter" && sig[1].L == "table")
            {
                string table = sig[2].T;
                int at = toks.IndexOf(sig[3]) + 1;
                var rest = toks.Skip(at).ToList();
                if (sig[4].L == "column") rest = rest.Skip(rest.IndexOf(sig[4]) + 1).ToList();
                if (sig[3].L == "add")
                {
                    var restSig = Sig(rest);
                    if (restSig.Count > 0 && restSig[0].T == "(" && restSig[restSig.Count - 1].T == ")")
                        rest = rest.Skip(rest.IndexOf(restSig[0]) + 1).Take(rest.IndexOf(restSig[restSig.Count - 1]) - rest.IndexOf(restSig[0]) - 1).ToList();
                    return SplitTop(rest).Select(def => "ALTER TABLE " + table + " ADD COLUMN " + ColumnDef(DropWord(def, "column"))).ToList();
                }
                if (sig[3].L == "alter")
                    return Rebuild(db, Bare(table), rest);
            }
            return new List<string> { Join(Expr(toks)) };
        }

        /// <summary>Token rewrites that apply anywhere in a statement.</summary>
        private static List<Tok> Expr(List<Tok> toks)
        {
            var o = new List<Tok>();
            var inList = new Stack<bool>();
            for (int k = 0; k < toks.Count; k++)
            {
                Tok t = toks[k];
                if (t.K == 'p' && t.T == "&") { o.Add(new Tok("||", 'p')); continue; }
                Tok prev = null, next = null;
                for (int b = o.Count - 1; b >= 0 && prev == null; b--) if (o[b].K != 'w') prev = o[b];
                for (int f = k + 1; f < toks.Count && next == null; f++) if (toks[f].K != 'w') next = toks[f];
                if (t.T == "(") inList.Push(prev != null && prev.L == "in");
                if (t.T == ")" && inList.Count > 0) inList.Pop();
                // Jet compares text without regard to case, also where a side is no column (LCase(x) = 'Y').
                if (t.K == 's' && (IsComparison(prev) || IsComparison(next) || inList.Count > 0 && inList.Peek()))
                { o.Add(t); o.Add(new Tok(" COLLATE NOCASE ", 'w')); continue; }
                if (t.K != 'i') { o.Add(t); continue; }
                int nx = k + 1;
                while (nx < toks.Count && toks[nx].K == 'w') nx++;
                bool call = nx < toks.Count && toks[nx].T == "(";
                bool prevDot = o.Count > 0 && o[o.Count - 1].T == ".";
                string l = t.L;
                if (!call && !prevDot && (l == "true" || l == "false")) { o.Add(new Tok(l == "true" ? "-1" : "0", 'n')); continue; }
                if (call && !prevDot)
                {
                    int close = nx + 1;
                    while (close < toks.Count && toks[close].K == 'w') close++;
                    bool empty = close < toks.Count && toks[close].T == ")";
                    if ((l == "now" || l == "date") && empty)
                    {
                        o.Add(new Tok(l == "now" ? "datetime('now','localtime')" : "datetime('now','localtime','start of day')", 'i'));
                        k = close;
                        continue;
                    }
                    string f = l == "lcase" ? "lower" : l == "ucase" ? "upper" : l == "len" ? "length" : l == "mid" ? "substr" : l == "nz" ? "ifnull" : null;
                    if (f != null) { o.Add(new Tok(f, 'i')); continue; }
                }
                o.Add(t);
            }
            return o;
        }

        private static bool IsComparison(Tok t) { return t != null && (t.K == 'p' && "=|<>|!=|<|>|<=|>=".Split('|').Contains(t.T) || t.L == "like"); }

        /// <summary>Splits tokens at commas outside parentheses.</summary>
        private static List<List<Tok>> SplitTop(List<Tok> toks)
        {
            var parts = new List<List<Tok>> { new List<Tok>() };
            int depth = 0;
            foreach (var t in toks)
            {
                if (t.T == "(") depth++;
                if (t.T == ")") depth--;
                if (depth == 0 && t.T == ",") parts.Add(new List<Tok>());
                else parts[parts.Count - 1].Add(t);
            }
            return parts.Where(p => Sig(p).Count > 0).ToList();
        }

        private static List<Tok> DropWord(List<Tok> toks, string word)
        {
            var s = Sig(toks);
            return s.Count > 1 && s[0].L == word ? toks.Skip(toks.IndexOf(s[0]) + 1).ToList() : toks;
        }

        /// <summary>(open, close) positions of the outermost parentheses of a CREATE TABLE.</summary>
        private static int[] Body(List<Tok> toks)
        {
            int open = toks.FindIndex(t => t.T == "("), depth = 0;
            for (int k = open; k >= 0 && k < toks.Count; k++)
            {
                if (toks[k].T == "(") depth++;
                if (toks[k].T == ")" && --depth == 0) return new[] { open, k };
            }
            throw AdoErrors.Make(AdoErrors.CommandError, "Syntax error in CREATE TABLE statement.");
        }

        private static string CreateTable(List<Tok> toks)
        {
            int[] b = Body(toks);
            var defs = SplitTop(toks.Skip(b[0] + 1).Take(b[1] - b[0] - 1).ToList()).Select(ColumnDef);
            return Join(toks.Take(b[0] + 1)) + string.Join(", ", defs) + Join(toks.Skip(b[1]));
        }

        /// <summary>One column definition with its Jet type turned into the SQLite type kept for it.</summary>
        private static string ColumnDef(List<Tok> def)
        {
            var s = Sig(def);
            string first = s[0].L;
            if (s[0].K == 'i' && (first == "constraint" || first == "primary" || first == "unique" || first == "foreign" || first == "check"))
                return Join(Expr(def)).Trim();
            if (s.Count < 2) return s[0].T;
            string type = s[1].T.ToUpperInvariant(), args = "";
            int k = 2;
            if (s.Count > 3 && s[2].T == "(")
            {
                int close = s.FindIndex(3, t => t.T == ")");
                args = string.Concat(s.Skip(3).Take(close - 3).Select(t => t.T));
                k = close + 1;
            }
            var rest = s.Skip(k).ToList();
            bool counter = type == "COUNTER" || type == "AUTOINCREMENT" || rest.Any(t => t.L == "identity");
            string mapped = counter ? "INTEGER PRIMARY KEY AUTOINCREMENT" : MapType(type, args);
            if (counter)
            {
                int id = rest.FindIndex(t => t.L == "identity");
                if (id >= 0) rest.RemoveRange(id, rest.Count > id + 1 && rest[id + 1].T == "(" ? rest.FindIndex(id, t => t.T == ")") - id + 1 : 1);
                int pk = rest.FindIndex(t => t.L == "primary");
                if (pk >= 0) rest.RemoveRange(pk, Math.Min(2, rest.Count - pk));
            }
            string tail = string.Join(" ", Expr(rest).Select(t => t.T));
            return s[0].T + " " + mapped + (tail.Length > 0 ? " " + tail : "");
        }

        /// <summary>
        /// The SQLite declared type for a Jet type. Text types keep their name and get Jet's
        /// case-insensitive comparison; the other names are the ones JetValue.KindOf reads back.
        /// </summary>
        private static string MapType(string type, string args)
        {
            bool sized = args.Length > 0 && args.All(ch => char.IsDigit(ch) || ch == ',' || ch == ' ');
            switch (type)
            {
                case "TEXT": case "VARCHAR": case "NVARCHAR": case "CHAR": case "NCHAR": case "CHARACTER": case "ALPHANUMERIC":
                    return type + (sized ? "(" + args + ")" : "") + " COLLATE NOCASE";
                case "STRING":
                    return "TEXT" + (sized ? "(" + args + ")" : "") + " COLLATE NOCASE";
                case "MEMO": case "LONGTEXT": case "LONGCHAR": case "NOTE": case "NTEXT":
                    return "LONGTEXT COLLATE NOCASE";
                case "INTEGER": case "INT": case "LONG": case "INTEGER4": return "INTEGER";
                case "SMALLINT": case "SHORT": case "INTEGER2": return "SMALLINT";
                case "BYTE": case "TINYINT": case "INTEGER1": return "TINYINT";
                case "BIT": case "YESNO": case "LOGICAL": case "LOGICAL1": case "BOOLEAN": return "BIT";
                case "DATE": case "DATETIME": case "TIME": case "TIMESTAMP": case "SMALLDATETIME": return "DATETIME";
                case "DOUBLE": case "FLOAT": case "FLOAT8": case "NUMBER": case "IEEEDOUBLE": return "DOUBLE";
                case "REAL": case "SINGLE": case "FLOAT4": case "IEEESINGLE": return "FLOAT4";
                case "CURRENCY": case "MONEY": return "CURRENCY";
                case "DECIMAL": case "NUMERIC": case "DEC": return "DECIMAL" + (sized ? "(" + args + ")" : "");
                case "BINARY": case "VARBINARY": case "LONGBINARY": case "OLEOBJECT": case "IMAGE": case "GENERAL": return "BLOB";
                default: return type + (sized ? "(" + args + ")" : "");
            }
        }

        /// <summary>ALTER TABLE t ALTER COLUMN c type: SQLite has no such statement, so the table is copied into a new one.</summary>
        private static List<string> Rebuild(SqliteConnection db, string table, List<Tok> colDef)
        {
            string orig, name;
            using (var cmd = db.CreateCommand())
            {
                cmd.CommandText = "SELECT name, sql FROM sqlite_master WHERE type = 'table' AND name = ? COLLATE NOCASE";
                cmd.Parameters.Add(new SqliteParameter { Value = table });
                using (var r = cmd.ExecuteReader())
                {
                    if (!r.Read()) throw new SqliteException("no such table: " + table);
                    name = r.GetString(0);
                    orig = r.GetString(1);
                }
            }
            string column = Bare(Sig(colDef)[0].T);
            var toks = Lex(orig);
            int[] b = Body(toks);
            bool found = false;
            var defs = SplitTop(toks.Skip(b[0] + 1).Take(b[1] - b[0] - 1).ToList()).Select(d =>
            {
                if (!string.Equals(Bare(Sig(d)[0].T), column, StringComparison.OrdinalIgnoreCase)) return Join(d).Trim();
                found = true;
                return ColumnDef(colDef);
            }).ToList();
            if (!found) throw new SqliteException("no such column: " + column);
            string tmp = "[" + name + "__ado_rebuild]";
            return new List<string>
            {
                "CREATE TABLE " + tmp + " (" + string.Join(", ", defs) + ")",
                "INSERT INTO " + tmp + " SELECT * FROM [" + name + "]",
                "DROP TABLE [" + name + "]",
                "ALTER TABLE " + tmp + " RENAME TO [" + name + "]"
            };
        }

        /// <summary>
        /// For a plain SELECT from one table, the same query with the row id added (so the rows can
        /// be updated through the recordset) and the table's name; null when the query is not such.
        /// </summary>
        internal static string WithRowid(string sql, out string table)
        {
            table = null;
            var toks = Lex(sql);
            var s = Sig(toks);
            if (s.Count < 4 || s[0].L != "select" || s[1].L == "distinct") return null;
            int depth = 0, from = -1;
            for (int k = 0; k < s.Count; k++)
            {
                if (s[k].T == "(") depth++;
                else if (s[k].T == ")") depth--;
                else if (depth == 0 && s[k].K == 'i')
                {
                    string l = s[k].L;
                    if (from < 0 && l == "from") from = k;
                    else if (l == "group" || l == "having" || l == "join" || l == "union" || l == "distinct") return null;
                }
            }
            if (from < 0 || from + 1 >= s.Count || (s[from + 1].K != 'b' && s[from + 1].K != 'i')) return null;
            int after = from + 2;
            if (after < s.Count && s[after].K == 'i' && s[after].L != "where" && s[after].L != "order") after++;
            if (after < s.Count && (s[after].T == "." || s[after].T == ",")) return null;
            table = Bare(s[from + 1].T);
            int at = toks.IndexOf(s[from]);
            return Join(toks.Take(at)).TrimEnd() + ", rowid AS " + RowidColumn + " " + Join(toks.Skip(at));
        }
    }
}
