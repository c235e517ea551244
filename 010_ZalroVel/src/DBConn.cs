/*
 * Holds process-wide database settings as public static fields: connection strings for the main,
 * transfer, prep and temporary databases, the engine selector, file names, server login values,
 * timeouts and transfer flags. Nothing here opens a connection. Callers assign the fields, and
 * each TeldeLioDAL helper except the _TempDB ones reads ConnectionString and DB_Type at the moment
 * it is called.
 */
namespace ZalroVel 
{
    public class DBConn : object
    {
        public static string ConnectionString;
        public static string ConnString_TransDB;
        public static string ConnString_PrepDB;
        public static string ConnString_DBTemp;
        public static string PageTitle;
        //For OLDB
        public static string DBTemp_CurrentDBName = "";
        public static long DBTemp_SumRecordsCount = 0;
        /// <summary>
        /// Default file name for the temporary Access database. Its folder, DBTempPath, starts
        /// empty until assigned.
        /// </summary>
        public static string DBTempName = "DBTemp.mdb";
        public static string DBTempPath = "";        
        
        /// <summary>
        /// Selects the database engine: 0 for Access through OleDb, 1 for SQL Server. The helpers
        /// in TeldeLioDAL branch on this value.
        /// </summary>
        public static int DB_Type = 0;
        public static string DB_Name_OLDB = "backup.mdb";
        public static string DB_Name_SQL = "RBBACKUP";
        public static string DB_Path = "";
        public static string DB_Server = "";
        public static string DB_User = "";
        public static string DB_Pass = "";
        public static string Active_TransDB_Name;
        /// <summary>
        /// Text meant to be appended to a connection string. In ADO.NET connection strings a
        /// Connection Timeout of 0 means wait without limit.
        /// </summary>
        public static string Conn_Timeout = ";Connection Timeout=0";
        /// <summary>
        /// Both timeouts start at 0. The TeldeLioDAL helpers set CommandTimeout to 0 themselves and
        /// do not read this field.
        /// </summary>
        public static int Command_Timeout = 0;
        public static int Connection_Timeout = 0;
        public static bool Scan_Status = false;
        public static string Prep_UKey = "";
        public static string Prep_HKey = "";
        public static string NP_Ext = "";
        public static bool OverrideNGTransfer = false;
        public static bool IsTransferwithOldClient = false;
    }
}
