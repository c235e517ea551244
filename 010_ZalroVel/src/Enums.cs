namespace ZalroVel
{
    /// <summary>DBConn.DB_Type: 0 the Access catalogue (backup.mdb), 1 SQL Server.</summary>
    public enum DBTypes { Access2K3DB = 0, SQLDB = 1 }
    public enum DATABASE_TYPE { AccessDB = 0, SQL2005Express = 1 }

    /// <summary>SetNames.BUType; 4 is a BitBackup (binary patch) set.</summary>
    public enum BPCentral_BackupType { BitBackup = 4 }
    public enum ENUM_BACKUPTYPE { BIT_BACKUP = 4 }

    /// <summary>Schedule.FileSelection: 0 archive bit, 1 modified date, 2 the fast-pick (intellisense) date.</summary>
    public enum BPCentral_FileSelection { ArchiveBit = 0, ModifiedDate = 1, Intellisense = 2 }
}
