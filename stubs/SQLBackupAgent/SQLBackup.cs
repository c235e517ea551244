// Stand-in for SQLBackupAgent.SQLBackup, the SQL Server backup agent that restores a database from its backup
// files (a host: the agent and its SQL Server are not here). It finds no SQL Server data folder and restores
// nothing, so the restore reports its failure.
using System;

namespace SQLBackupAgent
{
    public class SQLBackup
    {
        // The open ADODB connection to the SQL Server instance.
        public object ADO_SQLConnection { get; set; }

        public string LastError { get; private set; } = "";

        public string GetDbDefaultLocation(string sBackupFile)
        {
            LastError = "No SQL Server backup agent on this machine.";
            return "";
        }

        public bool RestoreBackupSet(string sDatabase, string sDataFolder, ref string[] arrFiles)
        {
            LastError = "No SQL Server backup agent on this machine; database " + sDatabase + " not restored.";
            return false;
        }
    }
}
