// Stand-in for the errors that the ADODB COM library raises: a COMException with ADO's HRESULT and
// message, as a caller of the COM library sees it.
using System.Runtime.InteropServices;

namespace ADODB
{
    internal static class AdoError
    {
        internal static COMException ObjectClosed() =>
            new COMException("Operation is not allowed when the object is closed.", unchecked((int)0x800A0E78));

        internal static COMException ObjectOpen() =>
            new COMException("Operation is not allowed when the object is open.", unchecked((int)0x800A0E79));

        internal static COMException NoCurrentRecord() =>
            new COMException("Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record.", unchecked((int)0x800A0BCD));

        internal static COMException NotUpdatable() =>
            new COMException("Current Recordset does not support updating. This may be a limitation of the provider, or of the selected locktype.", unchecked((int)0x800A0CB3));

        internal static COMException ItemNotFound() =>
            new COMException("Item cannot be found in the collection corresponding to the requested name or ordinal.", unchecked((int)0x800A0CC1));

        internal static COMException ProviderNotFound() =>
            new COMException("Provider cannot be found. It may not be properly installed.", unchecked((int)0x800A0E7A));

        internal static COMException NoOdbcDriver() =>
            new COMException("[Microsoft][ODBC Driver Manager] Data source name not found and no default driver specified", unchecked((int)0x80004005));

        /// <summary>
        /// Every SqlClient error becomes this single HRESULT with SqlClient's message, whereas ADO
        /// raises the provider's own HRESULT, which differs from one error to another.
        /// </summary>
        internal static COMException Provider(System.Exception e) =>
            new COMException(e.Message, unchecked((int)0x80040E14));
    }
}
