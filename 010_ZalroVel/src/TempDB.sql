-- The backup run's batch catalogues: the schema of TempDB\tempDB.mdb and TempDB\DBTemp.mdb, the
-- empty templates that the run copies for each session (tempDB.mdb to <set>_<ext>_backup_<n>.mdb,
-- which holds Catalog, Catalog_Temp and Patch; DBTemp.mdb to DBTemp_<set>_<ext>.mdb, which holds
-- DBNames). The build makes both templates from this file. No rows: the run adds its own.
-- Dates are written as DateTime.ToString() text and read back as text, hence TEXT.

-- Files as the scan catalogues them, before preparation.
CREATE TABLE Catalog (
    ID INTEGER PRIMARY KEY AUTOINCREMENT,
    DateStamp TEXT,
    SetNameID INTEGER,
    Extension TEXT,
    File TEXT,
    Status INTEGER DEFAULT 0,
    Attributes TEXT,
    Filename TEXT,
    StoreMethod INTEGER,
    StoreName TEXT,
    LongPathID INTEGER,
    LPathID INTEGER DEFAULT 0,
    OrigSize BIGINT,
    PrepSize BIGINT,
    PrepResult INTEGER DEFAULT 0,
    TrfResult INTEGER DEFAULT 0,
    EncryptMethod INTEGER,
    SubFolder TEXT,
    Patch INTEGER,
    PatchName TEXT,
    PatchResult INTEGER,
    FullPFolder TEXT,
    Plugin TEXT,
    DependentFolder TEXT,
    DependentSN TEXT,
    ModifiedDate TEXT,
    BackupLocation TEXT,
    PartialPurge TEXT,
    ProcessStage VARCHAR(1)
);

-- The same files while they are prepared and transferred.
CREATE TABLE Catalog_Temp (
    ID INTEGER PRIMARY KEY AUTOINCREMENT,
    DateStamp TEXT,
    SetNameID INTEGER,
    Extension TEXT,
    File TEXT,
    Restore INTEGER DEFAULT 0,
    Status INTEGER DEFAULT 0,
    Attributes TEXT,
    Filename TEXT,
    StoreMethod INTEGER,
    StoreName TEXT,
    LongPathID INTEGER,
    LPathID INTEGER DEFAULT 0,
    OrigSize BIGINT,
    PrepSize BIGINT,
    PrepResult INTEGER DEFAULT 0,
    TrfResult INTEGER DEFAULT 0,
    EncryptMethod INTEGER,
    SubFolder TEXT,
    Patch INTEGER,
    PatchName TEXT,
    PatchResult INTEGER,
    FullPFolder TEXT,
    Plugin TEXT,
    DependentFolder TEXT,
    DependentSN TEXT,
    ModifiedDate TEXT,
    BackupLocation TEXT,
    PartialPurge TEXT,
    ProcessStage VARCHAR(1)
);

-- Patch (binary delta) state of the files of the session.
CREATE TABLE Patch (
    SetNameID INTEGER,
    CatalogID INTEGER,
    FileName TEXT,
    BasePatchName TEXT,
    PatchCount INTEGER,
    PatchStatus INTEGER,
    LastBaseName TEXT
);

-- The session's batch databases (<set>_<ext>_backup_<n>.mdb) and how far each has got; Status is
-- text, '0' to '3'.
CREATE TABLE DBNames (
    ID INTEGER PRIMARY KEY AUTOINCREMENT,
    DBName TEXT,
    DateStamp TEXT,
    SetNameID INTEGER,
    Extension TEXT,
    RecordsCount INTEGER,
    Status TEXT
);
