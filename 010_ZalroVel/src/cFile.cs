/*
 * Holds the state of one file as it moves through backup preparation: its original name, size and
 * modified date, its compressed, encrypted and patch names, its status and error details, and the
 * VSS flags, names and index used when an open file is copied through a shadow copy. Every
 * property is a plain get and set over its own field with no checks, so whatever order the flags
 * follow is kept by callers. cPrepSet stores instances keyed by OriginalName and changes their
 * finished, progress and error fields during the VSS copy step.
 */
using System;

namespace ZalroVel
{
    /// <summary>
    /// Has no access modifier, so the class is internal and visible only inside its own assembly.
    /// </summary>
    class cFile
    {
        #region "Private variables"
        private string mOriginalName;
        private string sSubFolder;
        private long mOriginalSize;
        private string mEncryptedName;
        private string mCompressedName;
        private int mBackupStatus;
        private long mCompressedSize;
        private bool mPrepFinished;
        private long mErrorNumber;
        private string mErrorString;
        private int mEncryptMethod;
        private long mFileCount;
        private int mPatchType;
        private int mPatchResult;
        private string mPluginName;
        private string mDependentFolder;
        private string mPatchName;
        private string mTempPFile; //some tempfilename to deal with the renames
        private string mBasePatchName;
        private long mPatchCount;
        private bool mCompressComplete;
        private bool mInProgress;

        private bool bVssBackupRequired;
        private bool bVssBackupStarted;
        private bool bVssBackupFinished;
        private string sVssBackupFile;
        private long lngVssBackupFileIndex;
        private string sVssOriginalFilename;     //this is the file to be marked off as finished after vss process completion.
        private bool bVssPatchAttempted;

        private DateTime modifieddate;                //modified Date of the file
        private bool bIsProcessed = false;                //bool checking for the Transfer thread to not process. Internal Use Only.
        private double iLongPathID;
        #endregion

        #region "Public Properties"
        /// <summary>
        /// DateTime is a value type, so a ModDate that was never set reads as DateTime.MinValue.
        /// </summary>
        public DateTime ModDate
        {
            get
            {
                return modifieddate;
            }
            set
            {
                modifieddate = value;
            }
        }
        //VSS parameter
        public bool VssBackupRequired
        {
            // cPrepSet.VSSOpenFilesList lists an item only when this is true, PrepFinished is
            // false and VssBackupFinished is false.
            get
            {
                return bVssBackupRequired;
            }
            set
            {
                bVssBackupRequired = value;
            }
        }
        public bool VssBackupStarted
        {
            get
            {
                return bVssBackupStarted;
            }
            // The setter stores the value it is given. Once assigned, the flag keeps that value
            // until it is assigned again.
            set
            {
                bVssBackupStarted = value;
            }
        }
        /// <summary>
        /// cPrepSet.UpdateVssOpenFileList sets this true after every copy attempt, whether it
        /// succeeded or failed. From then on VSSOpenFilesList skips the item, and
        /// CheckVSSCollection will hand it back and remove it.
        /// </summary>
        public bool VssBackupFinished
        {
            get
            {
                return bVssBackupFinished;
            }
            set
            {
                bVssBackupFinished = value;
            }
        }
        /// <summary>
        /// Path of the shadow-copied file. UpdateVssOpenFileList treats the copy as good only if
        /// this file exists and is longer than zero bytes, and then moves it to
        /// VssOriginalFilename.
        /// </summary>
        public string VssBackupFile
        {
            get
            {
                return sVssBackupFile;
            }
            set
            {
                sVssBackupFile = value;
            }
        }
        /// <summary>
        /// Each file stores its own index here. cPrepSet keeps a separate running VSSFileIndex,
        /// which IncrementVssRequiredFileCount advances by one.
        /// </summary>
        public long VssBackupFileIndex
        {
            get
            {
                return lngVssBackupFileIndex;
            }
            set
            {
                lngVssBackupFileIndex = value;
            }
        }
        /// <summary>
        /// Destination of the move from VssBackupFile. FileInfo.MoveTo throws when a file already
        /// exists there, and cPrepSet counts that as a copy error.
        /// </summary>
        public string VssOriginalFilename
        {
            get
            {
                return sVssOriginalFilename;
            }
            set
            {
                sVssOriginalFilename = value;
            }
        }
        public bool VssPatchAttempted
        {
            get
            {
                return bVssPatchAttempted;
            }
            set
            {
                bVssPatchAttempted = value;
            }
        }

        public bool IsProcessed
        {
            get
            {
                return bIsProcessed;
            }
            set
            {
                bIsProcessed = value;
            }
        }

        public string SubFolder
        {
            get
            {
                return sSubFolder;
            }
            set
            {
                sSubFolder = value;
            }
        }
        

        //External Compressing bool
        public bool InProgress
        {
            // After each VSS copy attempt, cPrepSet sets this and CompressComplete to false.
            get { return mInProgress; }
            set { mInProgress = value; }
        }

        //External Compressing bool
        public bool CompressionCompleted { get; set; }
           
        //Internal Compressing bool
        public bool CompressComplete
        {
            get { return mCompressComplete; }
            set { mCompressComplete = value; }
        }
        
        /// <summary>
        /// cPrepSet uses this as the key in its open-file dictionary, so it should be set before
        /// the item is added and stay unchanged while the item is there. The default key comparer
        /// is case-sensitive, so two names that differ only in letter case become separate entries.
        /// </summary>
        public string OriginalName
        {
            get
            {
                return mOriginalName;
            }
            set
            {
                mOriginalName = value;
            }
        }
        public long OriginalSize
        {
            get
            {
                return mOriginalSize;
            }
            set
            {
                mOriginalSize = value;
            }
        }
        public string EncryptedName
        {
            get
            {
                return mEncryptedName;
            }
            set
            {
                mEncryptedName = value;
            }
        }
        public string CompressedName
        {
            get
            {
                return mCompressedName;
            }
            set
            {
                mCompressedName = value;
            }
        }
        public int BackupStatus
        {
            get
            {
                return mBackupStatus;
            }
            set
            {
                mBackupStatus = value;
            }
        }

        public long CompressedSize
        {
            get
            {
                return mCompressedSize;
            }
            set
            {
                mCompressedSize = value;
            }
        }
        /// <summary>
        /// Items with this set to true are left out of VSSOpenFilesList. cPrepSet sets it true when
        /// a VSS copy fails, which takes the item out of later lists.
        /// </summary>
        public bool PrepFinished
        {
            get
            {
                return mPrepFinished;
            }
            set
            {
                mPrepFinished = value;
            }
        }
        /// <summary>
        /// cPrepSet sets this to 528 and sets ErrorString at the same time, on each of its three
        /// VSS failure paths.
        /// </summary>
        public long ErrorNumber
        {
            get
            {
                return mErrorNumber;
            }
            set
            {
                mErrorNumber = value;
            }
        }
        public string ErrorString
        {
            get
            {
                return mErrorString;
            }
            set
            {
                mErrorString = value;
            }
        }
        public int EncryptMethod
        {
            get
            {
                return mEncryptMethod;
            }
            set
            {
                mEncryptMethod = value;
            }
        }
        public long FileCount
        {
            get
            {
                return mFileCount;
            }
            set
            {
                mFileCount = value;
            }
        }
        public int PatchType
        {
            get
            {
                return mPatchType;
            }
            set
            {
                mPatchType = value;
            }
        }
        public int PatchResult
        {
            get
            {
                return mPatchResult;
            }
            set
            {
                mPatchResult = value;
            }
        }
        public string PluginName
        {
            get
            {
                return mPluginName;
            }
            set
            {
                mPluginName = value;
            }
        }
        public string DependentFolder
        {
            get
            {
                return mDependentFolder;
            }
            set
            {
                mDependentFolder = value;
            }
        }
        public string PatchName
        {
            get
            {
                return mPatchName;
            }
            set
            {
                mPatchName = value;
            }
        }
        public string TempPFile
        {
            get
            {
                return mTempPFile;
            }
            set
            {
                mTempPFile = value;
            }
        }
        public string BasePatchName
        {
            get
            {
                return mBasePatchName;
            }
            set
            {
                mBasePatchName = value;
            }
        }
        public long PatchCount
        {
            get
            {
                return mPatchCount;
            }
            set
            {
                mPatchCount = value;
            }
        }
        /// <summary>
        /// Stored as a double, which holds whole numbers exactly only up to 2^53.
        /// </summary>
        public double LongPathID
        {
            get { return iLongPathID; }
            set { iLongPathID = value; }
        }

        /// <summary>
        /// Starts as string.Empty, unlike the other string fields, which start as null. Reads
        /// return empty text until something else is assigned.
        /// </summary>
        private string sLongPathName=string.Empty;
        public string LongPathName
        {
            get { return sLongPathName; }
            set { sLongPathName = value; }
        }

        #endregion
    }
}
