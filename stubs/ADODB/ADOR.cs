// Stand-in replacing COM ADODB/ADOX and the Jet engine for running under Mono (see Connection.cs).
// The ADOR (ADO Recordset library) interfaces that 018's exports name early-bound
// (AppendRecordSet(ByRef objRecordset As ADOR.Recordset), For Each objField As ADOR.Field): the
// stand-in's Recordset, Fields and Field implement them.
using System.Collections;

namespace ADOR
{
    public interface Recordset
    {
        Fields Fields { get; }
        bool EOF { get; }
        void MoveNext();
    }

    public interface Fields : IEnumerable
    {
        int Count { get; }
        Field this[object Index] { get; }
    }

    public interface Field
    {
        string Name { get; }
        object Value { get; set; }
    }
}
