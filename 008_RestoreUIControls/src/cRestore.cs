using System;

namespace Restore.UIControls
{
	/// <summary>
	/// One file to restore: its catalogue row (and, for a patch, the row of its base file), where it is in the
	/// restore (Status: Manager.RestoreStatus) and where its stored copy is read from.
	/// </summary>
	public partial class cRestore
	{
		public cRestore()
		{
			RealRestore = true;
		}

		/// <summary>A tree or list entry; false for the folder nodes that stand for no catalogue file.</summary>
		public cRestore(bool bRealRestore)
		{
			RealRestore = bRealRestore;
		}

		public cRestore(long lRcdID, string sFileName, string sExt, string sSubFolder, long lSNID, DateTime dtDateStamp,
			string sAttrib, string sOrigName, int iStoreMethod, string sStoreName, int iEncryptMethod, string sPlugIn,
			string sFile, double dOrigSize, double dPrepSize, long lPatchType, string sPatchName, bool bPatchExist,
			string sBasePatchName, long lLPathID)
			: this()
		{
			RcdID = lRcdID;
			FileName = sFileName;
			Ext = sExt;
			SubFolder = sSubFolder;
			SNID = lSNID;
			DateStamp = dtDateStamp;
			Attrib = sAttrib;
			OrigName = sOrigName;
			StoreMethod = iStoreMethod;
			StoreName = sStoreName;
			EncryptMethod = iEncryptMethod;
			PlugIn = sPlugIn;
			File = sFile;
			OrigSize = dOrigSize;
			PrepSize = dPrepSize;
			PatchType = lPatchType;
			PatchName = sPatchName;
			bPatchExists = bPatchExist;
			BasePatchName = sBasePatchName;
			LPathID = lLPathID;
		}

		/// <summary>The catalogue row of the base file that a patch applies to.</summary>
		public void AddBaseInfo(long lRcdID, string sFileName, string sExt, string sSubFolder, long lSNID, DateTime dtDateStamp,
			string sAttrib, string sOrigName, int iStoreMethod, string sStoreName, int iEncryptMethod, double dOrigSize,
			double dPrepSize, bool bExists)
		{
			bRcdID = lRcdID;
			bFileName = sFileName;
			bExt = sExt;
			bSubFolder = sSubFolder;
			bSNID = lSNID;
			bDateStamp = dtDateStamp;
			bAttrib = sAttrib;
			bOrigName = sOrigName;
			bStoreMethod = iStoreMethod;
			bStoreName = sStoreName;
			bEncryptMethod = iEncryptMethod;
			bOrigSize = dOrigSize;
			bPrepSize = dPrepSize;
			bBaseExists = bExists;
		}

		// The catalogue row
		public long RcdID { get; set; }
		public string FileName { get; set; }
		public string Ext { get; set; }
		public string SubFolder { get; set; }
		public long SNID { get; set; }
		public DateTime DateStamp { get; set; }
		/// <summary>The Attributes column: the file's key, as the engine hands it to decryption and unzip.</summary>
		public string Attrib { get; set; }
		public string OrigName { get; set; }
		public int StoreMethod { get; set; }
		public string StoreName { get; set; }
		public int EncryptMethod { get; set; }
		public string PlugIn { get; set; }
		public string File { get; set; }
		public double OrigSize { get; set; }
		public double PrepSize { get; set; }
		public long PatchType { get; set; }
		public string PatchName { get; set; }
		public bool bPatchExists { get; set; }
		public string BasePatchName { get; set; }
		public long LPathID { get; set; }
		public string FullPFolder { get; set; }

		// The base file's row
		public long bRcdID { get; set; }
		public string bFileName { get; set; }
		public string bExt { get; set; }
		public string bSubFolder { get; set; }
		public long bSNID { get; set; }
		public DateTime bDateStamp { get; set; }
		public string bAttrib { get; set; }
		public string bOrigName { get; set; }
		public int bStoreMethod { get; set; }
		public string bStoreName { get; set; }
		public int bEncryptMethod { get; set; }
		public double bOrigSize { get; set; }
		public double bPrepSize { get; set; }
		public bool bBaseExists { get; set; }
		/// <summary>The file's name is kept in the long-path table (LPathID) instead of the catalogue row.</summary>
		public bool bPathID { get; set; }

		// Plug-in restores
		public string SQLInstance { get; set; }
		public string SQLUser { get; set; }
		public string SQLPass { get; set; }
		public bool HasDependentFile { get; set; }
		public string DependentFolder { get; set; }
		public string DependentFilename { get; set; }
		public bool DependentFileExists { get; set; }
		public string ExchangeItem { get; set; }

		// Progress
		public int Status { get; set; }
		public string SubStatus { get; set; } = "";
		/// <summary>0 until the host has filled in the full information, then 1, or 2 when it could not.</summary>
		public int HasFullInformation { get; set; }
		public bool RealRestore { get; set; }
		public bool RetryDone { get; set; }
		public bool ExtractinProgress { get; set; }
		public double DownloadCompleted { get; set; }
		public double bDownloadCompleted { get; set; }
		public double ExtractCompleted { get; set; }
		public double bExtractCompleted { get; set; }

		/// <summary>Bytes of the file and its base file downloaded so far.</summary>
		public double TotalDownload
		{
			get { return DownloadCompleted + bDownloadCompleted; }
		}

		/// <summary>Bytes of the file and its base file decrypted and unzipped so far.</summary>
		public double TotalExtract
		{
			get { return ExtractCompleted + bExtractCompleted; }
		}

		// Where the stored copy is read from: the local store or the cloud folder, else the download cache
		public bool LocalFile { get; set; }
		public string LocalPath { get; set; } = "";
		public bool CSFile { get; set; }
		public string CloudPath { get; set; } = "";
		public bool BaseLocalFile { get; set; }
		public bool BaseCSFile { get; set; }
	}
}
