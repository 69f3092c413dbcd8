// Stand-in replacing COM ADODB/ADOX and the Jet engine for running under Mono (see Connection.cs).
// ADODB.Command with "?" parameters, bound by position as the Jet provider binds them: from the
// Parameters collection, or from the array passed to Execute.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace ADODB
{
    [ProgId("ADODB.Command"), ComVisible(true)]
    public class Command
    {
        public object ActiveConnection { get; set; }
        public string CommandText { get; set; } = "";
        public Parameters Parameters { get; } = new Parameters();

        public Parameter CreateParameter(string Name = "", int Type = 0, int Direction = 1, int Size = 0, object Value = null)
        {
            return new Parameter { Name = Name, Value = Value };
        }

        public Recordset Execute([Optional] ref object RecordsAffected, [Optional] object Parameters, int Options = -1)
        {
            var conn = ActiveConnection as Connection;
            if (conn == null) throw AdoErrors.Unusable();
            IList<object> args = Connection.Given(Parameters) ? ((IEnumerable)Parameters).Cast<object>().ToList()
                : this.Parameters.Select(p => p.Value).ToList();
            return conn.Execute(CommandText, args, ref RecordsAffected, Options);
        }
    }

    public class Parameters : List<Parameter>
    {
        public new void Append(Parameter Object) { Add(Object); }
    }

    public class Parameter
    {
        public string Name { get; set; }
        public object Value { get; set; }
    }
}
