// Stand-in for ADODB.Command of the ADODB COM library: the callers only create one and run their
// SQL through Connection.Execute and Recordset.Open, so it has no members of its own.
namespace ADODB
{
    public class Command
    {
    }
}
