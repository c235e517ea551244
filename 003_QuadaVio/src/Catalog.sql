-- The client's catalogue database (DBType 1: SQL Server; DBName defaults to RBBACKUP), in its
-- plainest working form: every table and column that the parts read or write. Columns that the
-- parts add themselves when missing (Catalog.Delete, FileIndex, RStatus, ProcessStage and
-- SetNames.RStatus) are here as well, so each job finds them on a new database.

-- Backup sets.
CREATE TABLE SetNames (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    BUType INT NULL,
    AutoSelect BIT NULL,
    SQLInstance NVARCHAR(255) NULL,
    SQLUser NVARCHAR(255) NULL,
    SQLPass NVARCHAR(255) NULL,
    RStatus INT NULL DEFAULT 0
)
GO

-- The files, folders and wildcard filters (FilePath 'WILDCARDS') of each backup set.
CREATE TABLE BackupSet (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    SetNameID INT NULL,
    FilePath NVARCHAR(MAX) NULL,
    [FileName] NVARCHAR(MAX) NULL,
    FileExt NVARCHAR(255) NULL,
    [Type] INT NULL,
    [Status] INT NULL,
    Permanent NVARCHAR(1) NULL,
    Temp_Status INT NULL,
    NTFSFileName NVARCHAR(MAX) NULL
)
GO

-- One row per backed-up file of each session.
CREATE TABLE [Catalog] (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    DateStamp DATETIME NULL,
    SetNameID INT NULL,
    Extension NVARCHAR(255) NULL,
    [File] NVARCHAR(MAX) NULL,
    [Restore] BIT NULL DEFAULT 0,
    [Delete] BIT NULL DEFAULT 0,
    [Status] INT NULL DEFAULT 0,
    Attributes NVARCHAR(255) NULL,
    [Filename] NVARCHAR(MAX) NULL,
    StoreMethod INT NULL,
    StoreName NVARCHAR(MAX) NULL,
    LongPathID INT NULL,
    LPathID INT NULL DEFAULT 0,
    OrigSize FLOAT NULL,
    PrepSize FLOAT NULL,
    PrepResult INT NULL DEFAULT 0,
    TrfResult INT NULL DEFAULT 0,
    EncryptMethod INT NULL,
    SubFolder NVARCHAR(MAX) NULL,
    Patch INT NULL,
    PatchName NVARCHAR(255) NULL,
    PatchResult INT NULL,
    FullPFolder NVARCHAR(255) NULL,
    Plugin NVARCHAR(255) NULL,
    DependentFolder NVARCHAR(MAX) NULL,
    DependentSN NVARCHAR(255) NULL,
    ModifiedDate DATETIME NULL,
    BackupLocation NVARCHAR(255) NULL,
    PartialPurge NVARCHAR(255) NULL,
    ProcessStage VARCHAR(1) NULL,
    FileIndex INT NULL DEFAULT 0,
    FileVersion NVARCHAR(255) NULL,
    RStatus INT NULL DEFAULT 0
)
GO

-- Catalog rows of a session before they are moved into Catalog.
CREATE TABLE Catalog_Temp (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    DateStamp DATETIME NULL,
    SetNameID INT NULL,
    Extension NVARCHAR(255) NULL,
    [File] NVARCHAR(MAX) NULL,
    [Restore] INT NULL DEFAULT 0,
    [Status] INT NULL DEFAULT 0,
    Attributes NVARCHAR(255) NULL,
    [Filename] NVARCHAR(MAX) NULL,
    StoreMethod INT NULL,
    StoreName NVARCHAR(MAX) NULL,
    LongPathID INT NULL,
    LPathID INT NULL DEFAULT 0,
    OrigSize BIGINT NULL,
    PrepSize BIGINT NULL,
    PrepResult INT NULL DEFAULT 0,
    TrfResult INT NULL DEFAULT 0,
    EncryptMethod INT NULL,
    SubFolder NVARCHAR(MAX) NULL,
    Patch INT NULL,
    PatchName NVARCHAR(255) NULL,
    PatchResult INT NULL,
    FullPFolder NVARCHAR(255) NULL,
    Plugin NVARCHAR(255) NULL,
    DependentFolder NVARCHAR(MAX) NULL,
    DependentSN NVARCHAR(255) NULL,
    ModifiedDate DATETIME NULL,
    BackupLocation NVARCHAR(255) NULL,
    PartialPurge NVARCHAR(255) NULL,
    ProcessStage VARCHAR(1) NULL,
    FileIndex INT NULL DEFAULT 0,
    FileVersion NVARCHAR(255) NULL
)
GO

-- Paths longer than 255 characters, referenced by Catalog.LongPathID.
CREATE TABLE LongPaths (
    PathID INT IDENTITY(1,1) PRIMARY KEY,
    LongPath NVARCHAR(MAX) NULL
)
GO

-- Paths of 256 characters and more, split into folder and file, referenced by Catalog.LPathID.
CREATE TABLE LongPaths256 (
    LPathID INT IDENTITY(1,1) PRIMARY KEY,
    SourceFolder NVARCHAR(MAX) NULL,
    SourceFile NVARCHAR(MAX) NULL,
    DestFolder NVARCHAR(MAX) NULL,
    DestFile NVARCHAR(MAX) NULL,
    SetNameID INT NULL,
    Extension NVARCHAR(255) NULL
)
GO

-- Patch (incremental delta) state of each file.
CREATE TABLE Patch (
    SetNameID INT NULL,
    CatalogID INT NULL,
    [FileName] NVARCHAR(MAX) NULL,
    BasePatchName NVARCHAR(255) NULL,
    PatchCount INT NULL,
    PatchStatus INT NULL,
    LastBaseName NVARCHAR(255) NULL
)
GO

-- One row per backup session (Extension) with its counters.
CREATE TABLE BackupAudit (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    SetNameID INT NULL,
    Extension NVARCHAR(255) NULL,
    [Status] INT NULL,
    Attributes NVARCHAR(255) NULL,
    SubFolder NVARCHAR(MAX) NULL,
    StartTimeStamp DATETIME NULL,
    DateStamp DATETIME NULL,
    Selected BIGINT NULL DEFAULT 0,
    SelectedBytes BIGINT NULL DEFAULT 0,
    Prepared BIGINT NULL DEFAULT 0,
    PreparedBytes BIGINT NULL DEFAULT 0,
    NotStored BIGINT NULL DEFAULT 0,
    NotStoredBytes BIGINT NULL DEFAULT 0,
    Transferred BIGINT NULL DEFAULT 0,
    TransferredBytes BIGINT NULL DEFAULT 0,
    Skipped BIGINT NULL DEFAULT 0,
    SkippedBytes BIGINT NULL DEFAULT 0,
    Warnings BIGINT NULL DEFAULT 0,
    FileSelection INT NULL,
    PatchNumber INT NULL,
    PatchThreshold INT NULL,
    HostRcdID INT NULL,
    Permanent INT NULL DEFAULT 0,
    ExchBackupType INT NULL DEFAULT 0
)
GO

-- Exceptions of a session.
CREATE TABLE BackupAuditLog (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    DateStamp DATETIME NULL,
    SetNameID INT NULL,
    Extension NVARCHAR(255) NULL,
    [File] NVARCHAR(MAX) NULL,
    [Filename] NVARCHAR(MAX) NULL,
    Attributes NVARCHAR(255) NULL,
    [Exception] NVARCHAR(MAX) NULL,
    ExcepCode INT NULL,
    [Status] INT NULL
)
GO

-- The client's preferences: one row.
CREATE TABLE Preferences (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    EncryptMethod INT NULL DEFAULT 0,
    EncryptPW NVARCHAR(255) NULL,
    TempPath NVARCHAR(MAX) NULL,
    PatchRefPath NVARCHAR(MAX) NULL,
    FTPLogin NVARCHAR(255) NULL,
    FTPUserName NVARCHAR(255) NULL,
    FTPPassword NVARCHAR(255) NULL,
    ServerURL NVARCHAR(255) NULL,
    FTPPort NVARCHAR(10) NULL,
    Authentication NVARCHAR(255) NULL,
    OverridePW NVARCHAR(255) NULL,
    ClientLocks NVARCHAR(MAX) NULL
)
GO

INSERT INTO Preferences (EncryptMethod) VALUES (0)
GO

-- The schedule and options of each backup set.
CREATE TABLE Schedule (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    SetNameID INT NULL,
    BUType INT NULL,
    Frequency INT NULL,
    StartTime DATETIME NULL,
    SetDate NVARCHAR(50) NULL,
    [Window] INT NULL,
    Suspended BIT NULL,
    Mon BIT NULL, Tue BIT NULL, Wed BIT NULL, Thu BIT NULL, Fri BIT NULL, Sat BIT NULL, Sun BIT NULL,
    [First] BIT NULL, [Second] BIT NULL, [Third] BIT NULL, [Fourth] BIT NULL, [Fifth] BIT NULL,
    EncryptMethod INT NULL,
    CompLevel INT NULL,
    StoreMethod INT NULL,
    FileSelection INT NULL,
    PatchMode INT NULL,
    PatchNumber INT NULL,
    PatchThreshold INT NULL,
    PurgeDays INT NULL,
    PurgeDeleted BIT NULL,
    SetsOnServer INT NULL,
    SizeLimit BIGINT NULL,
    SchedulerFlags NVARCHAR(50) NULL,
    ShutDown BIT NULL,
    NETReady NVARCHAR(50) NULL,
    WindowsUserName NVARCHAR(255) NULL,
    WindowsPassword NVARCHAR(255) NULL,
    Permanent BIT NULL,
    BackupLocation NVARCHAR(10) NULL
)
GO

-- Where the scheduled backups go.
CREATE TABLE Schedules (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    SetNameID INT NULL,
    BackupLoc NVARCHAR(255) NULL
)
GO

-- Databases backed up by the SQL Server plug-in.
CREATE TABLE DBNames (
    ID INT IDENTITY(1,1) PRIMARY KEY,
    DBName NVARCHAR(255) NULL,
    DateStamp DATETIME NULL,
    SetNameID INT NULL,
    Extension NVARCHAR(255) NULL,
    RecordsCount INT NULL,
    [Status] INT NULL
)
GO

-- The catalogue joined with its long paths and set names; restore and delete redefine it with
-- ALTER VIEW before they build their own views on it.
CREATE VIEW FullCatalog AS
SELECT [Catalog].ID, [Catalog].DateStamp, [Catalog].SetNameID, [Catalog].Extension, [Catalog].[File],
    [Catalog].[Restore], [Catalog].[Status], [Catalog].Attributes, [Catalog].[Filename], [Catalog].StoreMethod,
    [Catalog].StoreName, [Catalog].LongPathID, [Catalog].OrigSize, [Catalog].PrepSize, [Catalog].TrfResult,
    [Catalog].PrepResult, [Catalog].Patch, [Catalog].FullPFolder, '' AS LongPath,
    CASE WHEN [Catalog].LPathID > 0 AND [Catalog].Extension = L.Extension AND [Catalog].SetNameID = L.SetNameID
        THEN (L.SourceFolder + '\' + L.SourceFile) ELSE [Catalog].[Filename] END AS OrigName,
    [Catalog].SubFolder, [Catalog].EncryptMethod, [Catalog].Plugin, [Catalog].ModifiedDate, [Catalog].PatchName,
    [Catalog].DependentFolder, [Catalog].BackupLocation, [Catalog].LPathID, [Catalog].[Delete], [Catalog].FileIndex,
    SetNames.[Name] AS SetName
FROM [Catalog] LEFT JOIN LongPaths256 L ON L.LPathID = [Catalog].LPathID
    INNER JOIN SetNames ON SetNames.ID = [Catalog].SetNameID
GO
