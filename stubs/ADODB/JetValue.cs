// Stand-in replacing COM ADODB/ADOX and the Jet engine for running under Mono (see Connection.cs).
// Values between VB callers and SQLite: a field's .NET type follows the column's declared Jet type
// (Text -> String, Long/Integer -> Integer, YesNo -> Boolean, Date -> Date, Double, Currency ->
// Decimal, ...), Null is DBNull. Dates are stored as 'yyyy-MM-dd HH:mm:ss' text, which sorts and
// compares like Jet's dates; Yes is stored as -1 as in Jet.
using System;
using System.Globalization;
using Mono.Data.Sqlite;

namespace ADODB
{
    internal enum Kind { Other, Text, Int, Short, Byte, Long, Double, Single, Decimal, Bool, Date, Binary }

    internal static class JetValue
    {
        private const string DateFormat = "yyyy-MM-dd HH:mm:ss";

        internal static string DateText(DateTime d) { return d.ToString(DateFormat, CultureInfo.InvariantCulture); }

        /// <summary>The kind of a column from its SQLite declared type (as JetSql.MapType writes it).</summary>
        internal static Kind KindOf(string decl)
        {
            string d = (decl ?? "").ToUpperInvariant();
            int p = d.IndexOf('(');
            if (p >= 0) d = d.Substring(0, p);
            switch (d.Trim())
            {
                case "": return Kind.Other;
                case "INTEGER": case "INT": case "LONG": case "COUNTER": case "AUTOINCREMENT": return Kind.Int;
                case "SMALLINT": case "SHORT": return Kind.Short;
                case "TINYINT": case "BYTE": return Kind.Byte;
                case "BIGINT": return Kind.Long;
                case "BIT": case "YESNO": case "LOGICAL": case "BOOLEAN": return Kind.Bool;
                case "DATETIME": case "DATE": case "TIME": case "TIMESTAMP": return Kind.Date;
                case "DOUBLE": case "FLOAT": case "NUMBER": return Kind.Double;
                case "FLOAT4": case "SINGLE": case "REAL": return Kind.Single;
                case "CURRENCY": case "MONEY": case "DECIMAL": case "NUMERIC": return Kind.Decimal;
                case "BLOB": return Kind.Binary;
                default: return Kind.Text;
            }
        }

        internal static object Read(SqliteDataReader r, int i, Kind k)
        {
            if (r.IsDBNull(i)) return DBNull.Value;
            DateTime d;
            switch (k)
            {
                case Kind.Text:
                    return r.GetString(i);
                case Kind.Date:
                    string s = r.GetString(i);
                    return TryDate(s, out d) ? d : (object)s;
                case Kind.Other:
                    object v = r.GetValue(i);
                    if (v is long && (long)v >= int.MinValue && (long)v <= int.MaxValue) return (int)(long)v;
                    if (v is string && ((string)v).Length == DateFormat.Length && DateTime.TryParseExact((string)v, DateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, out d)) return d;
                    return v;
                case Kind.Binary:
                    return r.GetValue(i);
                default:
                    try { return Assign(r.GetValue(i), k); }
                    catch (System.Runtime.InteropServices.COMException) { return r.GetValue(i); }
            }
        }

        private static bool TryDate(string s, out DateTime d)
        {
            return DateTime.TryParseExact(s, new[] { DateFormat, "yyyy-MM-dd" }, CultureInfo.InvariantCulture, DateTimeStyles.None, out d)
                || DateTime.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, out d)
                || DateTime.TryParse(s, CultureInfo.GetCultureInfo("en-US"), DateTimeStyles.AllowWhiteSpaces, out d);
        }

        /// <summary>
        /// Converts a value assigned to a field to the field's type, as ADO does when it is set; a
        /// value that does not convert fails as ADO's "Multiple-step operation" error.
        /// </summary>
        internal static object Assign(object v, Kind k)
        {
            if (v is Field f) v = f.Value;
            if (v == null || v is DBNull) return DBNull.Value;
            var c = CultureInfo.CurrentCulture;
            try
            {
                switch (k)
                {
                    case Kind.Text:
                        return v is bool ? ((bool)v ? "True" : "False") : Convert.ToString(v, c);
                    case Kind.Int: return v is bool ? ((bool)v ? -1 : 0) : Convert.ToInt32(v, c);
                    case Kind.Short: return v is bool ? (short)((bool)v ? -1 : 0) : Convert.ToInt16(v, c);
                    case Kind.Byte: return Convert.ToByte(v, c);
                    case Kind.Long: return v is bool ? ((bool)v ? -1L : 0L) : Convert.ToInt64(v, c);
                    case Kind.Double: return Convert.ToDouble(v, c);
                    case Kind.Single: return Convert.ToSingle(v, c);
                    case Kind.Decimal: return Convert.ToDecimal(v, c);
                    case Kind.Bool:
                        string s = v as string;
                        if (s == null) return Convert.ToDouble(v, c) != 0;
                        s = s.Trim().ToLowerInvariant();
                        if (s == "true" || s == "yes" || s == "on") return true;
                        if (s == "false" || s == "no" || s == "off") return false;
                        return double.Parse(s, c) != 0;
                    case Kind.Date:
                        DateTime d;
                        if (v is DateTime) return v;
                        if (v is string && TryDate((string)v, out d)) return d;
                        if (v is double) return DateTime.FromOADate((double)v);
                        throw new FormatException();
                    default:
                        return v;
                }
            }
            catch (Exception ex) when (ex is FormatException || ex is InvalidCastException || ex is OverflowException)
            {
                throw AdoErrors.Make(AdoErrors.MultiStep, "Multiple-step OLE DB operation generated errors. Check each OLE DB status value, if available. No work was done.");
            }
        }

        /// <summary>The value as SQLite stores it.</summary>
        internal static object ToStorage(object v)
        {
            if (v is Field f) v = f.Value;
            if (v == null) return DBNull.Value;
            if (v is DateTime) return DateText((DateTime)v);
            if (v is bool) return (bool)v ? -1 : 0;
            return v;
        }
    }
}
