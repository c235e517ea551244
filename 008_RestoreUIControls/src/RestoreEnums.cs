namespace Restore.UIControls
{
	/// <summary>Log levels of Manager.WriteLog: a line is written when its level is at or below LogLevel.</summary>
	public enum LogStatus
	{
		Process = 1,
		Detailed = 3
	}

	public enum EnumLog
	{
		LOG_ERROR = 0,
		LOG_VERBOSE = 3
	}

	/// <summary>Catalogue EncryptMethod values as the restore engine reads them; 2 to 6 are the cCryptoSys methods (value - 2), 10 compression alone.</summary>
	public enum EncryptMethod
	{
		RBSEncryption = 0,
		NoEncryption = 1,
		AES256 = 7,
		XceedAES = 8
	}

	public enum EnumEncryptMethod
	{
		ENUM_NOTENCRYPTED = 1,
		ENUM_COMPZIPANDCRYPTO = 7,
		ENUM_AES256_NEW = 9
	}

	/// <summary>Catalogue PatchType: 0 a whole file, 1 a base file that patches apply to, 2 a patch.</summary>
	public enum EnumPatchType
	{
		ENUMFULLFILE = 0,
		ENUMBASEFILE = 1,
		ENUMPATCHFILE = 2
	}

	/// <summary>The progress of one file in the older progress list: the same values as Manager.RestoreStatus.</summary>
	public static class RestoreStatus
	{
		public const int Pending = 0;
		public const int Download = 1;
		public const int DownloadComp = 2;
		public const int Extract = 3;
		public const int ExtractComp = 4;
		public const int ErrorsInCRC = 5;
		public const int ErrorsInSize = 7;
	}

	/// <summary>The outcome that an Exchange item's restore reports on its file (colRestore.UpdateExchItems).</summary>
	public static class logUploadError
	{
		public const int SUCCESS = 4;
		public const int ERR = 5;
	}

	public partial class Manager
	{
		/// <summary>cRestore.Status: where a file is in download, decrypt/unzip and write.</summary>
		public enum RestoreStatus
		{
			RS_NONE = 0,
			RS_DOWNLOADING = 1,
			RS_DOWNLOADED = 2,
			RS_EXTRACTING = 3,
			RS_EXTRACTED = 4,
			RS_DOWNLOAD_FAILED = 5,
			RS_RESTORE_FAILED = 7
		}

		/// <summary>Settings DBType (Manager.DBType): 0 the Access catalogue backup.mdb, 1 SQL Server.</summary>
		public static class eDataBaseType
		{
			public const int MDB = 0;
			public const int MSSQL = 1;
		}

		public enum dbType
		{
			ACCESS = 0,
			MSSQL = 1
		}

		public enum IMPORTANCE
		{
			VERBOSE = 3
		}

		public static void WriteLog(string strMessage, LogStatus status)
		{
			WriteLog(strMessage, (int)status);
		}

		public static void WriteLog(string strMessage, IMPORTANCE importance)
		{
			WriteLog(strMessage, (int)importance);
		}
	}
}
