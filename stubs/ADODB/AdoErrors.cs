// Stand-in replacing COM ADODB/ADOX and the Jet engine for running under Mono (see Connection.cs).
// Errors are raised as COMException with the HRESULTs that ADO and Jet raise, so that VB callers
// see the same Err.Number: ADO's own errors (0x800A....) read as 3021, 3265, 3704, ... and Jet's
// as -2147217904 (unknown column), -2147217900 (syntax), -2147217865 (unknown table), -2147467259.
using System;
using System.Runtime.InteropServices;
using Mono.Data.Sqlite;

namespace ADODB
{
    public enum CursorTypeEnum { adOpenUnspecified = -1, adOpenForwardOnly = 0, adOpenKeyset = 1, adOpenDynamic = 2, adOpenStatic = 3 }
    public enum LockTypeEnum { adLockUnspecified = -1, adLockReadOnly = 1, adLockPessimistic = 2, adLockOptimistic = 3, adLockBatchOptimistic = 4 }
    public enum CursorLocationEnum { adUseNone = 1, adUseServer = 2, adUseClient = 3 }
    public enum ObjectStateEnum { adStateClosed = 0, adStateOpen = 1 }

    internal static class AdoErrors
    {
        internal const int Fail = unchecked((int)0x80004005);
        internal const int NotInCollection = unchecked((int)0x800A0CC1);   // 3265
        internal const int NoCurrentRecord = unchecked((int)0x800A0BCD);   // 3021
        internal const int ObjectClosed = unchecked((int)0x800A0E78);      // 3704
        internal const int ObjectOpen = unchecked((int)0x800A0E79);        // 3705
        internal const int NoConnection = unchecked((int)0x800A0E7D);      // 3709
        internal const int NotUpdatable = unchecked((int)0x800A0CB3);      // 3251
        internal const int NotInContext = unchecked((int)0x800A0C93);      // 3219
        internal const int NoProvider = unchecked((int)0x800A0E7A);        // 3706
        internal const int NoValueGiven = unchecked((int)0x80040E10);
        internal const int CommandError = unchecked((int)0x80040E14);
        internal const int NoSuchTable = unchecked((int)0x80040E37);
        internal const int DatabaseExists = unchecked((int)0x80040E17);
        internal const int MultiStep = unchecked((int)0x80040E21);

        internal static COMException Make(int hr, string message)
        {
            return new COMException(message, hr);
        }

        internal static COMException Closed() { return Make(ObjectClosed, "Operation is not allowed when the object is closed."); }
        internal static COMException NoRecord() { return Make(NoCurrentRecord, "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record."); }
        internal static COMException ReadOnly() { return Make(NotUpdatable, "Current Recordset does not support updating. This may be a limitation of the provider, or of the selected locktype."); }
        internal static COMException Unusable() { return Make(NoConnection, "The connection cannot be used to perform this operation. It is either closed or invalid in this context."); }
        internal static COMException NotFound() { return Make(NotInCollection, "Item cannot be found in the collection corresponding to the requested name or ordinal."); }

        /// <summary>Maps an SQLite failure onto the error Jet gives for the same fault.</summary>
        internal static COMException FromSqlite(SqliteException ex)
        {
            string detail = ex.Message;
            int nl = detail.LastIndexOf('\n');
            if (nl >= 0) detail = detail.Substring(nl + 1);
            string d = detail.ToLowerInvariant();
            if (d.StartsWith("no such table"))
                return Make(NoSuchTable, "The Microsoft Jet database engine cannot find the input table or query '" + After(detail) + "'.  Make sure it exists and that its name is spelled correctly.");
            if (d.StartsWith("no such column"))
                return Make(NoValueGiven, "No value given for one or more required parameters. (" + detail + ")");
            if (d.Contains("syntax error") || d.Contains("already exists") || d.StartsWith("duplicate column"))
                return Make(CommandError, "Syntax error or invalid definition in the statement. (" + detail + ")");
            if (d.Contains("unique constraint"))
                return Make(Fail, "The changes you requested to the table were not successful because they would create duplicate values in the index, primary key, or relationship. (" + detail + ")");
            if (d.Contains("locked") || d.Contains("busy"))
                return Make(Fail, "Could not update; currently locked. (" + detail + ")");
            return Make(Fail, detail);
        }

        private static string After(string detail)
        {
            int c = detail.IndexOf(':');
            return c < 0 ? detail : detail.Substring(c + 1).Trim();
        }
    }
}
