/*
 * Tracks one preparation batch: counts of loaded, prepared and failed files, counts of files that
 * need a VSS open-file copy, and a dictionary of those open files keyed by original name. Callers
 * add items with AddFileToVSSCollection and take the pending ones with VSSOpenFilesList. After
 * copying, they pass that list to UpdateVssOpenFileList, which moves each shadow copy into place
 * and marks the item finished. Finished items are then collected one at a time with
 * CheckVSSCollection, which removes each one as it returns it. No member takes a lock, so callers
 * on several threads must coordinate access themselves.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using ScanLibrary;

namespace ZalroVel
{
    /// <summary>
    /// Has no access modifier, so the class is internal to its assembly.
    /// </summary>
    class cPrepSet
    {
        #region "Public variables"

        /// <summary>
        /// Public and mutable, so callers can change it directly as well as through the methods
        /// below. Keys use the default case-sensitive string comparer.
        /// </summary>
        public Dictionary<string, cFile> mColOpenFiles = new Dictionary<string, cFile>();


        #endregion

        #region "Private variables"
        protected LogWriter log;

        private long m_lngVssRequiredFileCount;
        private long m_lngVssFileProcessCount;
        private long m_lngVssCopyDoneCount;
        private long m_lngVssCopyErrorCount;
        private bool m_bOpenFileBackupStarted;
        private bool m_bOpenFileBackupFinished;
        private bool m_bVssVariablesReset;

        /// <summary>
        /// Raised by IncrementVssRequiredFileCount or replaced through the VSSFileIndex setter. No
        /// method lowers it.
        /// </summary>
        private long m_lngVSSFileIndex;

        private long mlngFilesPrepared;
        private long mlngFilesNotPrepared;
        private long mlngLoadedCount;
        private long mlngBatchFilesProcessed;
       
        private static int SESSION_LOG = 0;
        private static int BACKUP_LOG = 1;
        private static int DEBUG_LOG = 2;
        private static int BOTH_LOG = 3;

        private static int LOG0 = 0;
        private static int LOG1 = 1;
        private static int LOG2 = 2;
        private static int LOG3 = 3;

        #endregion
        #region "Public Properties"

        public long LoadedCount
        {
            get
            {
                return mlngLoadedCount;
            }
            set
            {
                mlngLoadedCount = value;
            }
        }
        public long BatchFilesProcessed
        {
            get
            {
                return mlngBatchFilesProcessed;
            }
            set
            {
                mlngBatchFilesProcessed = value;
            }
        }
        public long FilesPrepared
        {
            get
            {
                return mlngFilesPrepared;
            }
            set
            {
                mlngFilesPrepared = value;
            }
        }
        public long FilesNotPrepared
        {
            get
            {
                return mlngFilesNotPrepared;
            }
            set
            {
                mlngFilesNotPrepared = value;
            }
        }
        public long VssRequiredFileCount
        {
            get
            {
                return m_lngVssRequiredFileCount;
            }
            set
            {
                m_lngVssRequiredFileCount = value;
            }
        }

        public long VssFileCopyDoneCount
        {
            get
            {
                return m_lngVssCopyDoneCount;
            }
            set
            {
                m_lngVssCopyDoneCount = value;
            }
        }
        public long VssFileCopyErrorCount
        {
            get
            {
                return m_lngVssCopyErrorCount;
            }
            set
            {
                m_lngVssCopyErrorCount = value;
            }
        }
        public bool VssOpenFileBackupStarted
        {
            get
            {
                return m_bOpenFileBackupStarted;
            }
            set
            {
                m_bOpenFileBackupStarted = value;
            }
        }
        public bool VssOpenFileBackupFinished
        {
            get
            {
                return m_bOpenFileBackupFinished;
            }
            set
            {
                m_bOpenFileBackupFinished = value;
            }
        }
        /// <summary>
        /// IncrementVssRequiredFileCount raises this count, and UpdateVssOpenFileList lowers it
        /// once per item. Used only through those methods, it gives the number of files still
        /// waiting for a VSS copy.
        /// </summary>
        public long VssFileProcessCount
        {
            get
            {
                return m_lngVssFileProcessCount;
            }
            set
            {
                m_lngVssFileProcessCount = value;
            }
        }
        /// <summary>
        /// Stops at zero: when the count is already 0, a call leaves it at 0.
        /// </summary>
        public void DecrementVssFileProcessCount()
        {
            if (m_lngVssFileProcessCount > 0)
            {
                m_lngVssFileProcessCount -= 1;
            }
        }
        /// <summary>
        /// One call advances three counters together. Starting from 0, 0 and 0, two calls give
        /// required 2, in process 2 and index 2. Of the three, only the in-process count has a
        /// method that lowers it.
        /// </summary>
        public void IncrementVssRequiredFileCount()
        {
            m_lngVssRequiredFileCount += 1;
            m_lngVssFileProcessCount += 1;
            m_lngVSSFileIndex += 1;
        }
        public void IncrementVssFileCopyDoneCount()
        {
            m_lngVssCopyDoneCount += 1;
        }
        public void IncrementVssFileCopyErrorCount()
        {
            m_lngVssCopyErrorCount += 1;
        }
        public long VSSFileIndex
        {
            get
            {
                return m_lngVSSFileIndex;
            }
            set
            {
                m_lngVSSFileIndex = value;
            }
        }
        /// <summary>
        /// Each outcome also advances BatchFilesProcessed. Starting from zero, 3 prepared and 1 not
        /// prepared give a batch count of 4, which equals FilesPrepared plus FilesNotPrepared
        /// unless the setters are used.
        /// </summary>
        public void IncrementFilesNotPrepared()
        {
            mlngFilesNotPrepared += 1;
            mlngBatchFilesProcessed += 1;
        }

        public void IncrementFilesPrepared()
        {
            mlngFilesPrepared += 1;
            mlngBatchFilesProcessed += 1;
        }
        public void IncrementFilesLoaded()
        {
            mlngLoadedCount += 1;
        }
        /// <summary>
        /// Stops at zero, in the same way as DecrementVssFileProcessCount.
        /// </summary>
        public void DecrementFilesLoaded()
        {
            if (mlngLoadedCount > 0)
            {
                mlngLoadedCount -= 1;
            }
        }

        #endregion

        #region "VSS Required Functions"
        /// <summary>
        /// Keeps the first item stored under a name, and a later item with the same OriginalName is
        /// ignored. A null OriginalName makes ContainsKey or Add throw; the exception is caught, so
        /// the item is not stored and the caller gets no signal.
        /// </summary>
        public void AddFileToVSSCollection(cFile fitem)
        {
            try
            {
                //adding a dictonary Entry check
                if (mColOpenFiles.Count > 0)
                {
                    if (!mColOpenFiles.ContainsKey(fitem.OriginalName))
                        mColOpenFiles.Add(fitem.OriginalName, fitem);
                }
                else
                    mColOpenFiles.Add(fitem.OriginalName, fitem);
            }
            catch (Exception ex)
            {
            }
        }
        /// <summary>
        /// Removes every tracked item. The VSS counters keep their values.
        /// </summary>
        public void ResetVssCollection()
        {
            mColOpenFiles.Clear();
        }
        /// <summary>
        /// Returns the stored item for the argument's OriginalName only when that item's
        /// VssBackupFinished is true, and removes it. A second call for the same name then returns
        /// null, as does a call for an unfinished or unknown name. The object returned is the one
        /// that was stored, which need not be the argument itself.
        /// </summary>
        public cFile CheckVSSCollection(cFile cfileitem)
        {
            //Only returns 1 item from the collection
            try
            {
                if (mColOpenFiles.Count > 0)
                {
                    cFile citem;
                    if (mColOpenFiles.TryGetValue(cfileitem.OriginalName, out citem) && citem.VssBackupFinished)
                    {
                        mColOpenFiles.Remove(cfileitem.OriginalName);
                        return citem;
                    }
                
                }
                return null;
            }
            catch (Exception ex)
            {
                return null;
            }
        }   
        //Function to fetch ready to check files in Dictonary for vss copy
        public Dictionary<string,cFile> VSSOpenFilesList()
        {
            // Builds a new dictionary that holds the same cFile objects, not copies of them.
            // Changes made through the returned list, as UpdateVssOpenFileList makes, therefore
            // also show in mColOpenFiles.
            Dictionary<string, cFile> cfileitem = new Dictionary<string, cFile>();
            cFile citem ;
            try
            {
                if (mColOpenFiles.Count > 0)
                    {
                        foreach (KeyValuePair<string,cFile> entry in mColOpenFiles)
                            {
                                try
                                {
                                    citem = new cFile();
                                    citem = entry.Value;
                                    if (!citem.PrepFinished && citem.VssBackupRequired && !citem.VssBackupFinished)
                                        cfileitem.Add(citem.OriginalName,citem);
                                }
                                catch (Exception ex)
                                {
                                }
                    }
                }
                return cfileitem;
            }
            catch (Exception ex)
            {
            }
            return cfileitem;    
        }   
        //Function to update process completed files in Dictonary for vss copy
        public void UpdateVssOpenFileList(Dictionary<string,cFile> vssOpenFiles)
        {
            // For each item, marks it finished and not in progress, lowers the in-process VSS
            // count, and then moves the shadow copy to the original path. A successful move counts
            // a copy as done. A missing copy, a zero-length copy or a failed move counts a copy
            // error and a file not prepared, sets PrepFinished and records the error. For example,
            // three items where one moves, one is empty and one is missing give done +1, errors
            // +2, not prepared +2 and BatchFilesProcessed +2.
            try
            {
                if (vssOpenFiles.Count > 0)
                {
                    cFile citem;
                    foreach  (KeyValuePair<string,cFile> item in vssOpenFiles)
                    {    
                            try
                            {
                                // A null entry ends the whole update at that point, and the
                                // entries after it stay as they were.
                                if (item.Value == null)
                                    return;
                                citem = item.Value;
                                citem.VssBackupFinished = true;
                                citem.InProgress = false;
                                citem.CompressComplete = false;
                                // Lowered before the outcome of the copy is known, so success and
                                // failure each reduce the in-process count by one.
                                DecrementVssFileProcessCount();
                                if (File.Exists(citem.VssBackupFile))
                                {
                                    FileInfo fileinfo = new FileInfo(citem.VssBackupFile);
                                    long lngsize = fileinfo.Length;
                                    // A zero-length copy is handled the same way as a missing one.
                                    if (lngsize > 0)
                                    {
                                        try
                                        {
                                            //File operation without progress will be faster.
                                            fileinfo.MoveTo(citem.VssOriginalFilename);
                                            IncrementVssFileCopyDoneCount(); // file operation completed sucessfully
                                        }
                                        catch (Exception)
                                        {
                                            IncrementVssFileCopyErrorCount();
                                            IncrementFilesNotPrepared();
                                            citem.PrepFinished = true;
                                            // All three failure paths set the same number and
                                            // text, so these fields alone do not show which kind
                                            // of failure happened.
                                            citem.ErrorNumber = 528;
                                            citem.ErrorString = "VSS Open File Backup Failed";
                                        }
                                    }
                                    else
                                    {
                                        IncrementVssFileCopyErrorCount();     //second file still not accesible to back up on file lock release
                                        IncrementFilesNotPrepared();
                                        citem.PrepFinished = true;
                                        citem.ErrorNumber = 528;
                                        citem.ErrorString = "VSS Open File Backup Failed";
                                    }

                                }
                                else
                                {
                                    IncrementVssFileCopyErrorCount();     //second file still not accesible to back up on file lock release
                                    IncrementFilesNotPrepared();
                                    citem.PrepFinished = true;
                                    citem.ErrorNumber = 528;
                                    citem.ErrorString = "VSS Open File Backup Failed";
                                }                               
                            }
                            catch (Exception ex)
                            {
                            }
                    }
                }
            }
            catch (Exception ex)
            {
            }
        }
        #endregion

    }
}
