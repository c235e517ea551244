namespace CalbeZo
{
    /// <summary>The catalogue database kinds, as the DBType setting holds them.</summary>
    internal static class Constants
    {
        internal enum eDatabaseType
        {
            Access = 0,
            SQLServer = 1
        }
    }
}
