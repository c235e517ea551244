using System.Windows.Forms;
using System.Drawing.Drawing2D;
using System.Globalization;
using System.Data.SqlClient;
using System.Data.Odbc;


namespace CalbeZo
{
    #region classProperty
    /// <summary>
    /// Holds culture information for formatting. It has no members beyond the field.
    /// </summary>
    internal class clsproperty
    {
        private CultureInfo cinfo;
    }
    #endregion
}

namespace GarleVik
{
    public class GarleVikClass
    {
        public GarleVikClass()
		{
		}
    }
}
