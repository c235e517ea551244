// Stand-in for ADODB.Fields and ADODB.Field of the ADODB COM library: the columns of the current
// record of a Recordset, by name or ordinal, with Value to read and to set.
namespace ADODB
{
    public class Fields
    {
        private readonly Recordset recordset;

        internal Fields(Recordset recordset)
        {
            this.recordset = recordset;
        }

        public Field this[object Index] => new Field(recordset, recordset.Ordinal(Index));
    }

    public class Field
    {
        private readonly Recordset recordset;
        private readonly int ordinal;

        internal Field(Recordset recordset, int ordinal)
        {
            this.recordset = recordset;
            this.ordinal = ordinal;
        }

        public object Value
        {
            get => recordset.GetValue(ordinal);
            set => recordset.SetValue(ordinal, value);
        }
    }
}
