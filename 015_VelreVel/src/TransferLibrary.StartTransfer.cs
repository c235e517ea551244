/*
 * Uploads staged backup files from a local temp folder to an FTP server and records each outcome
 * in the catalogues. StartTransfer first builds two connection strings: one for the temp Access
 * catalogue that lists the staged rows, and one for the main catalogue, which is Access or SQL
 * Server. It then connects, fetches the session record id once, and loads the queue of rows and
 * the patch details. Each row passes through a Cancel and Pause check, a reconnect, name
 * resolution, the upload and optional size verification with one retry. A success inserts the main
 * catalogue entry, resets the archive bit, deletes the staged copy, updates patch records and
 * clears the temp entry, while a failure clears the temp entry and, for stage "5" rows, is counted
 * and recorded as an exception. Class fields such as objDTtransfer, IsFileTransferred, ST_FileID,
 * ST_SubFolder and ST_TransferStatus carry state between these steps and across calls.
 */
using System;
using System.Data;
using System.Linq;

namespace VelreVel
{
    public partial class TransferLibrary
    {
        #region Private Method StartTransfer
        /// <summary>
        /// Sends every staged file listed in the temp catalogue to the FTP server, one row at a
        /// time. Each row ends as transferred (ProcessStage "4", Status 2) or not transferred
        /// (ProcessStage "3", Status 1). ST_TransferStatus is left as "Completed" or "Error" when
        /// the method returns. Cancel and Pause are read from BackupProgressStatus before each row
        /// and after each upload attempt.
        /// </summary>
        private void StartTransfer()
        {
            // Version and ST_LogSize are copied into the class fields strVersion and lngLogSize at
            // the start of every call, so each run picks up the values current when it begins.
            strVersion = Version;
            lngLogSize = ST_LogSize;

            // These locals are declared once and reused for every row. Each row overwrites them as
            // it is read, and nothing resets them between rows.
            int intFTPQueueLimit = 100, intFileID = 0;
            // sSourcePath is built only in the diagnostic pass, without the subfolder.
            // sLocalFilePath is the path actually checked and uploaded, and it includes the
            // subfolder.
            string sSourcePath = "", sLocalFilePath = "", sFileName = "", sStoreName = "", strSubFolder = "";
            // lngTraPrepSize is the size compared with what the server reports. lngTraOrgSize is
            // the size used for counters and progress text. lngFileSize holds the size returned by
            // VerifyServer.
            long lngPathID = 0, lngTraOrgSize = 0, lngTraPrepSize = 0, lngFileSize = 0;

            // sFilePathforBitBackup keeps the raw Filename column even after sFileName is replaced
            // by a long-path name. The patch lookup and the patch insert and update calls use it.
            string sProcessStage = "", sFilePathforBitBackup = "", strFileExtension = "";
            // Recomputed for every row from its process stage. It is passed to FileTransfer and to
            // every temp catalogue clear for that row.
            bool bIsOverrideNGTransfer = false;
            // Both strings are declared outside the try so the catch can log them.
            // strChkConnString points at the temp catalogue, and strTransConnString points at the
            // main catalogue.
            string strChkConnString = "", strTransConnString = "";

            // The log path changes only when a log folder is set. Otherwise strLog keeps its
            // earlier value.
            if (ST_LOGFolder != null && ST_LOGFolder != "")
            {
                // For example, ST_LOGFolder "C:\Logs" gives "C:\Logs\Transfer.log". The separator
                // is added by plain concatenation here, not through AppendBS.
                strLog = ST_LOGFolder + "\\Transfer.log";
            }
            // strBackupLog is refreshed from BackupLogPath on every call, whether or not a log
            // folder is set.
            strBackupLog = BackupLogPath;

            // "True" and "Trans" both turn on the numbered trace lines used throughout this
            // method.
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                // Any other strNpLog value, including null, skips every trace line guarded by this
                // same test.
                WriteLogFile("Calling StartTransfer().", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }

            // For example, FTPQueueLimit 250 sets the limit to 250, while 0 or -5 keeps the
            // default of 100.
            if (FTPQueueLimit > 0)
            {
                intFTPQueueLimit = FTPQueueLimit;
            }
            // Everything up to the final status is inside this one try. An exception from a
            // connection, a table read or a Convert call ends the whole run with status "Error",
            // and no later rows are tried in this call.
            try
            {
                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    // The trace markers are numbered by depth: 1.x for the outer phases, 2.x for
                    // queue handling, 3.x for each pass of the row loop and 4.x for the transfer
                    // work on a row.
                    WriteLogFile("StartTransfer(). --> 1.1", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }

                // The temp catalogue is always an Access file, even when the main catalogue is on
                // SQL Server. In the OLE DB connection string, Mode=16 opens it with share deny
                // none, so other processes can keep it open.
                strChkConnString = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" + AppendBS(SR_TempDBLocation) + SR_TempDBName + "; Mode=16";
                // DBType selects the main catalogue. strTransConnString is then passed to the
                // catalogue, exception, long-path and patch calls below that take a connection
                // string. The SQL variants of some of those calls take no string.
                if (DBType == clsDBType.DBTYPE_MDB)
                {
                    strTransConnString = "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" + AppendBS(MDBPath) + MDBName + "; Mode=16";
                }
                else if (SQLUserName != "")
                {
                    // When a SQL user name is set, the uid and password are used for SQL Server
                    // authentication.
                    strTransConnString = "Initial Catalog=SOLLAVAN;Data Source=" + SQLServerName + ";uid="
                    + SQLUserName + ";password=" + SQLPassword + ";persist security info=false;";
                }
                else
                {
                    // With no SQL user name, the connection uses integrated Windows authentication
                    // for the account running this code, and no password appears in the string.
                    strTransConnString = "Initial Catalog=SOLLAVAN;Data Source=" + SQLServerName + ";integrated security=SSPI;persist security info=false;";
                }

                // Cancel is checked before connecting, so a cancelled run closes the temp
                // catalogue even if the server cannot be reached.
                if (BackupProgressStatus == "Cancel")
                {
                    // The method does not return here. It goes on to connect and load the queue,
                    // and the Cancel check at the top of the loop then breaks out and calls
                    // UpdateDBTemp_MDB again. The status becomes "Completed" at the end of the try
                    // either way.
                    if (UpdateDBTemp_MDB(ST_DBTempConnString, true))
                    {
                        ST_TransferStatus = "Completed";
                    }
                }

                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("StartTransfer(). --> 1.2", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }

                // A failed connection skips the session id and the queue load, and goes to the
                // else branch below.
                if (ConnectHSFTP())
                {
                    // The session record id is fetched only once per session. The ini file is
                    // uploaded and downloaded back, and the RcdID value is then read from the
                    // downloaded copy.
                    if (sLoginRcdID.Trim() == "")
                    {
                        // sRcdID stays empty unless both the upload and the download succeed and
                        // the key holds a value. In that case ST_LoginRcdID is left unchanged.
                        string sRcdID = "";
                        TransferLibrary.INIFile objINIFile;
                        // The INI object points at the same local path that is uploaded and then
                        // overwritten by the download. Its reads therefore see the server's
                        // returned copy.
                        objINIFile = new TransferLibrary.INIFile(AppendBS(MDBPath) + "%session$info.ini");
                        // Because of &&, the download is attempted only after the upload succeeds.
                        if (SendSessionInfo(AppendBS(MDBPath) + "%session$info.ini", "%session$info.ini") && DownloadSessionInfo("%session$info.ini", AppendBS(MDBPath) + "%session$info.ini"))
                        {
                            sRcdID = objINIFile.IniReadValue("Session", "RcdID");
                            if (!string.IsNullOrEmpty(sRcdID))
                            {
                                // The check above reads sLoginRcdID, but the value found is stored
                                // in ST_LoginRcdID.
                                ST_LoginRcdID = sRcdID;
                                WriteLogFile("RCDProcess(). --> RCDID : " + sRcdID, gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                // The value just read is written back under the same section and
                                // key of the same local file.
                                objINIFile.IniWriteValue("Session", "RcdID", sRcdID);
                            }
                        }
                    }

                    // If the temp database file is missing, objDTtransfer is not reassigned and
                    // keeps whatever the field already held.
                    if (System.IO.File.Exists(AppendBS(SR_TempDBLocation) + SR_TempDBName))
                    {
                        // At most intFTPQueueLimit rows are read per run. The limit is 100 unless
                        // FTPQueueLimit is positive.
                        objDTtransfer = ST_GetTransDetails(intFTPQueueLimit, SR_TempDBLocation, SR_TempDBName);
                    }
                }
                else
                {
                    // When the connection fails, Cancel takes precedence over reporting a
                    // disconnect.
                    if (BackupProgressStatus == "Cancel")
                    {
                        if (UpdateDBTemp_MDB(ST_DBTempConnString, true))
                        {
                            ST_TransferStatus = "Completed";
                        }
                    }
                    else { ST_TransferStatus = "Disconnected"; }
                    // With no connection, the table is cleared so the loop below is skipped.
                    objDTtransfer = null;
                }

                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    WriteLogFile("StartTransfer(). --> 1.3", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }

                // With a null or empty table, control goes straight to the disposal below. The
                // status there becomes "Completed", replacing a "Disconnected" set above.
                if (objDTtransfer != null && objDTtransfer.Rows.Count > 0)
                {
                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("StartTransfer(). --> 2.1", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        // This is a diagnostic pass only. It logs each row and whether its staged
                        // file exists, and changes nothing.
                        for (int i = 0; i < objDTtransfer.Rows.Count; i++)
                        {
                            // No subfolder is included here. A row with SubFolder "A" is looked up
                            // as TemPath\StoreName in this pass, but as TemPath\A\StoreName in the
                            // upload loop.
                            sSourcePath = AppendBS(SR_TemPath) + objDTtransfer.Rows[i]["StoreName"].ToString();
                            // The numeric columns are parsed from their text. A DBNull column
                            // gives an empty string, Convert.ToInt32("") throws FormatException,
                            // and the run ends in the outer catch.
                            intFileID = Convert.ToInt32(objDTtransfer.Rows[i]["ID"].ToString());
                            lngTraOrgSize = Convert.ToInt64(objDTtransfer.Rows[i]["OrigSize"].ToString());
                            lngTraPrepSize = Convert.ToInt64(objDTtransfer.Rows[i]["PrepSize"].ToString());
                            sFileName = objDTtransfer.Rows[i]["Filename"].ToString();
                            sProcessStage = objDTtransfer.Rows[i]["ProcessStage"].ToString();
                            lngPathID = Convert.ToInt64(objDTtransfer.Rows[i]["LPathID"].ToString());
                            sFilePathforBitBackup = objDTtransfer.Rows[i]["Filename"].ToString();
                            strFileExtension = objDTtransfer.Rows[i]["Extension"].ToString();
                            WriteLogFile("StartTransfer(). --> sProcessStage : " + sProcessStage, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            // The total row count is logged again on every row of this pass.
                            WriteLogFile("StartTransfer(). --> objDTtransfer.Rows.Count : " + objDTtransfer.Rows.Count.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("StartTransfer(). --> sSourcePath : " + sSourcePath.ToString() + " (FileID : " + intFileID.ToString() + ")", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            WriteLogFile("StartTransfer(). --> sorgFilePath : " + sFileName.ToString()
                                + " - (Orig Size : " + lngTraOrgSize.ToString() + ") - (Prep Size : " + lngTraPrepSize.ToString() + ")", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            if (System.IO.File.Exists(sSourcePath))
                            {
                                WriteLogFile("StartTransfer(). --> File Exists : TRUE", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            }
                            else
                            {
                                WriteLogFile("StartTransfer(). --> File Exists : FALSE", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            }
                        }
                    }

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        WriteLogFile("StartTransfer(). --> 2.2", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }

                    // objDTpatch is read only in the bit-backup step, after a successful catalogue
                    // insert.
                    if (System.IO.File.Exists(AppendBS(SR_TempDBLocation) + SR_TempDBName))
                    {
                        // Patch details are loaded only if the temp database file exists.
                        // objDTpatch keeps its previous value otherwise.
                        objDTpatch = ST_GetPatchDetails(SR_TempDBLocation, SR_TempDBName);
                    }

                    // Rows are handled in table order. Each pass ends in one of three ways: a
                    // Cancel break, a Pause re-poll, or the transfer work on row i.
                    for (int i = 0; i < objDTtransfer.Rows.Count; i++)
                    {
                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            WriteLogFile("StartTransfer(). --> 3.1", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                        // IsFileTransferred is a class field, so it is reset for each row. Without
                        // the reset, an earlier row's success could leak into the later checks on
                        // this row.
                        IsFileTransferred = false;
                        // BackupProgressStatus must not be null here. Calling ToString on null
                        // throws NullReferenceException, which the outer catch turns into status
                        // "Error".
                        WriteLogFile("StartTransfer(). --> BackupProgressStatus : " + BackupProgressStatus.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                        if (BackupProgressStatus == "Cancel")
                        {
                            // Cancel clears the table and leaves the loop. The Dispose call after
                            // the loop sits inside a try with an empty catch, so the null table
                            // there is tolerated.
                            i = 0;
                            objDTtransfer = null;
                            // The status is set to "Completed" only if the temp update reports
                            // success. The end of the try sets it anyway after the break.
                            if (UpdateDBTemp_MDB(ST_DBTempConnString, true))
                            {
                                ST_TransferStatus = "Completed";
                            }
                            break;
                        }
                        else if (BackupProgressStatus == "Pause")
                        {
                            // While paused, the index steps back so the loop's i++ lands on the
                            // same row again. The loop keeps polling this branch until the status
                            // becomes something other than "Pause".
                            i = i - 1;
                        }
                        else
                        {
                            if (strNpLog == "True" || strNpLog == "Trans")
                            {
                                // This marker is logged only for a row that is neither cancelled
                                // nor paused.
                                WriteLogFile("StartTransfer(). --> 4.1", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            }
                            // The connection is checked again before every file, so a drop during
                            // a long queue stops the loop instead of failing each remaining row.
                            if (!ConnectHSFTP())
                            {
                                // After a failed reconnect, Cancel sets "Completed" whatever
                                // UpdateDBTemp_MDB returns, unlike the other Cancel branches that
                                // test its result.
                                if (BackupProgressStatus == "Cancel")
                                {
                                    UpdateDBTemp_MDB(ST_DBTempConnString, true);
                                    ST_TransferStatus = "Completed";
                                }
                                else { ST_TransferStatus = "Disconnected"; }
                                // Rows after this one are not processed in this call. The end of
                                // the try later overwrites "Disconnected" with "Completed".
                                break;
                            }

                            // Only slashes are removed. Backslashes and other characters in the
                            // column pass through into both the local path and the server path.
                            strSubFolder = objDTtransfer.Rows[i]["SubFolder"].ToString();
                            // Slashes are stripped so the subfolder is one plain name. For
                            // example, "/A/" becomes "A" and the local path becomes
                            // TemPath\A\StoreName.
                            strSubFolder = strSubFolder.Replace("/", "");
                            sStoreName = objDTtransfer.Rows[i]["StoreName"].ToString();
                            // For example, SR_TemPath "D:\Temp", SubFolder "/A/" and StoreName
                            // "x.bin" give "D:\Temp\A\x.bin".
                            sLocalFilePath = AppendBS(SR_TemPath) + AppendBS(strSubFolder) + sStoreName;

                            // These columns are read again for the upload, independently of the
                            // diagnostic pass, so the values always belong to row i.
                            intFileID = Convert.ToInt32(objDTtransfer.Rows[i]["ID"].ToString());
                            lngTraOrgSize = Convert.ToInt64(objDTtransfer.Rows[i]["OrigSize"].ToString());
                            lngTraPrepSize = Convert.ToInt64(objDTtransfer.Rows[i]["PrepSize"].ToString());
                            sFileName = objDTtransfer.Rows[i]["Filename"].ToString();
                            sProcessStage = objDTtransfer.Rows[i]["ProcessStage"].ToString();
                            sFilePathforBitBackup = objDTtransfer.Rows[i]["Filename"].ToString();
                            strFileExtension = objDTtransfer.Rows[i]["Extension"].ToString();
                            // LPathID is parsed as a long. A value of zero or less means the
                            // Filename column is used as the name.
                            lngPathID = Convert.ToInt64(objDTtransfer.Rows[i]["LPathID"].ToString());

                            // A positive LPathID means the real file name is kept in the long-path
                            // table. It replaces the Filename column value for logging, upload and
                            // the archive bit reset.
                            if (lngPathID > 0)
                            {
                                // The Access lookup reads the main catalogue through
                                // strTransConnString. The SQL lookup takes only the id.
                                if (DBType == clsDBType.DBTYPE_MDB)
                                {
                                    sFileName = ST_GetFileName_256_MDB(strTransConnString, lngPathID);
                                }
                                else { sFileName = ST_GetFileName_256_SQL(lngPathID); }
                            }

                            // ST_OverrideNGTransfer is read for every row, so changing it during a
                            // run affects the rows that follow.
                            if (ST_OverrideNGTransfer)
                            {
                                // This override forces every row into stage "5". That turns on the
                                // failure handling below: counting, server-side delete, long-path
                                // cleanup and exception records.
                                sProcessStage = "5";
                            }

                            // The flag is set only for stage "5". Without it, a failed row still
                            // gets its temp entry cleared, but it is neither counted as not
                            // transferred nor written as an exception.
                            if (sProcessStage == "5")
                            {
                                bIsOverrideNGTransfer = true;
                            }
                            else
                            {
                                bIsOverrideNGTransfer = false;
                            }

                            // Whether the staged file exists decides the branch. A present file
                            // goes to upload, and a missing file goes to the catalogue check in
                            // the else branch further down.
                            if (System.IO.File.Exists(sLocalFilePath))
                            {
                                // The ids of every staged file found on disk are collected as a
                                // comma list, for example "12" and then "12,15".
                                if (string.IsNullOrEmpty(ST_FileID))
                                {
                                    // This method never clears ST_FileID, so the list grows across
                                    // rows and across calls on the same object.
                                    ST_FileID = intFileID.ToString();
                                }
                                else
                                {
                                    ST_FileID = ST_FileID + "," + intFileID.ToString();
                                }

                                // The server directory is created only when the subfolder differs
                                // from the previous file's subfolder. Rows with the same subfolder
                                // next to each other share one create call.
                                if (ST_SubFolder != strSubFolder)
                                {
                                    // ST_SubFolder is a field that persists between calls. The
                                    // first file of a new run skips the create if its subfolder
                                    // matches the last file of the previous run. Because the field
                                    // is set before the create, a failed create is not retried for
                                    // the following rows in the same subfolder.
                                    ST_SubFolder = strSubFolder;
                                    DoMakeDirectory(strSubFolder);
                                }

                                // The retry counter starts from zero for each file.
                                mlngFileRetryCNT = 0;
                                // The progress text shows the original size, not the prepared size
                                // that is sent.
                                sTransferProgress = "Transferring" + " (" + FileSize(lngTraOrgSize) + ")";
                                // BCTransfer.ini is removed before each upload. A missing file or
                                // a failed delete is ignored.
                                try { System.IO.File.Delete(AppendBS(MDBPath) + "BCTransfer.ini"); }
                                catch { }
                                // The upload sends sLocalFilePath to the subfolder under the name
                                // sStoreName. It also passes sFileName, which may be the long-path
                                // name, the prepared size and the override flag.
                                if (FileTransfer(sLocalFilePath, strSubFolder, sStoreName, sFileName, lngTraPrepSize, bIsOverrideNGTransfer))
                                {
                                    // When a Cancel is seen after a successful upload, the break
                                    // skips the catalogue insert, the archive bit reset, the
                                    // staged file delete and the temp clear for this row.
                                    if (BackupProgressStatus == "Cancel")
                                    {
                                        i = 0;
                                        objDTtransfer = null;
                                        if (UpdateDBTemp_MDB(ST_DBTempConnString, true))
                                        {
                                            ST_TransferStatus = "Completed";
                                        }
                                        break;
                                    }
                                    else if (BackupProgressStatus == "Pause")
                                    {
                                        // This row is finished here. The pause takes effect at the
                                        // top of the loop, before the next row.
                                    }

                                    // When ST_VerifyFileinServer is false, a true return from
                                    // FileTransfer alone marks the row as transferred.
                                    WriteLogFile("StartTransfer(). --> ST_VerifyFileinServer : " + ST_VerifyFileinServer, gCATEGORY_DEBUG, gLOGMODE_VERBOSE);

                                    #region Transfer Verification

                                    if (ST_VerifyFileinServer)
                                    {
                                        // The server path is the FTP directory joined with the
                                        // subfolder, then the store name. The same path is used
                                        // for the size check, the delete and the retry check.
                                        lngFileSize = VerifyServer(AppendFS(sFTPDirectory, strSubFolder) + sStoreName, 0);
                                        // A stored size that differs from the prepared size means
                                        // the upload is incomplete or wrong. Only a larger server
                                        // file is deleted first. A smaller one is left in place
                                        // before the retry.
                                        if (lngFileSize != lngTraPrepSize)
                                        {
                                            if (lngFileSize > lngTraPrepSize)
                                            {
                                                try
                                                {
                                                    // If the client is disconnected, one reconnect is
                                                    // tried before the delete. If that reconnect fails,
                                                    // nothing is deleted and no error is logged.
                                                    if (ftpClnt.Connected)
                                                    {
                                                        ftpClnt.Delete(AppendFS(sFTPDirectory, strSubFolder) + sStoreName);
                                                    }
                                                    else if (ConnectHSFTP()) { ftpClnt.Delete(AppendFS(sFTPDirectory, strSubFolder) + sStoreName); }
                                                }
                                                catch (Exception exDel)
                                                {
                                                    // A failed delete is only logged. The retry below
                                                    // runs whatever the delete's outcome.
                                                    WriteLogFile("Excp(StartTransfer(ftpClnt)). Ex -- " + exDel.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                                }
                                            }

                                            // The retry passes the same arguments as the first
                                            // upload.
                                            WriteLogFile("StartTransfer(). --> Retry filetransfer...", gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                            // Verification allows exactly one more upload attempt.
                                            // A second mismatch or a failed upload is final for
                                            // this row.
                                            if (FileTransfer(sLocalFilePath, strSubFolder, sStoreName, sFileName, lngTraPrepSize, bIsOverrideNGTransfer))
                                            {
                                                // lngFileSize is overwritten with the size after the
                                                // retry, and that value is what the logs below
                                                // report.
                                                lngFileSize = VerifyServer(AppendFS(sFTPDirectory, strSubFolder) + sStoreName, 0);
                                                // This compares against the prepared (compressed)
                                                // size, not the original size. For example, PrepSize
                                                // 40960 must match a stored size of exactly 40960
                                                // bytes.
                                                if (lngFileSize != lngTraPrepSize)
                                                {
                                                    // The temp entry is cleared for every row that fails
                                                    // here, with or without the override. Only override
                                                    // rows are counted, logged and recorded below.
                                                    IsFileTransferred = false;
                                                    ClearCatalogTempforServerTransfer_MDB(strChkConnString, intFileID, bIsOverrideNGTransfer);
                                                    if (bIsOverrideNGTransfer)
                                                    {
                                                        IncrementFilesNotTransferred(lngTraOrgSize);
                                                        WriteLogFile("File is not transferred. FileName : " + sStoreName.ToString() + " - (Comp.Size: " + lngTraPrepSize.ToString() + " Bytes)", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                                        WriteLogFile("FILE INTEGRITY VERIFIED FAILED: " + sFileName.ToString() + " - (Orig.Size: " + lngTraOrgSize.ToString() + " Bytes)", gCATEGORY_OFF, gLOGMODE_DEFAULT);
                                                        // These assignments change only the in-memory
                                                        // DataTable row and do not write to the catalogue.
                                                        objDTtransfer.Rows[i]["ProcessStage"] = "3";
                                                        objDTtransfer.Rows[i]["Status"] = 1;
                                                        // "State : 2" marks a size mismatch after a
                                                        // successful retry upload, and "State : 1" below
                                                        // marks a retry upload that failed.
                                                        WriteLogFile("StartTransfer(). --> State : 2", gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                                        WriteLogFile("StartTransfer(). --> lngFileSize : " + lngFileSize.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                                        WriteLogFile("StartTransfer(). --> lngTraPrepSize : " + lngTraPrepSize.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                                        if (DBType == clsDBType.DBTYPE_MDB)
                                                        {
                                                            // Error 504 marks a size mismatch after the retry.
                                                            // Error 604 below marks an upload that failed
                                                            // outright.
                                                            WriteException_MDB(strTransConnString, Convert.ToInt32(objDTtransfer.Rows[i]["SetNameID"].ToString()), objDTtransfer.Rows[i]["Extension"].ToString(),
                                                            objDTtransfer.Rows[i]["Filename"].ToString(), objDTtransfer.Rows[i]["Filename"].ToString(), "FILE INTEGRITY VERIFIED FAILED.", 504);
                                                        }
                                                        else
                                                        {
                                                            // The SQL variant takes the same arguments as the
                                                            // Access one, including the connection string.
                                                            WriteException_SQL(strTransConnString, Convert.ToInt32(objDTtransfer.Rows[i]["SetNameID"].ToString()), objDTtransfer.Rows[i]["Extension"].ToString(),
                                                             objDTtransfer.Rows[i]["Filename"].ToString(), objDTtransfer.Rows[i]["Filename"].ToString(), "FILE INTEGRITY VERIFIED FAILED.", 504);
                                                        }
                                                    }
                                                }
                                                else
                                                {
                                                    // A retry whose size matches is treated exactly like
                                                    // a first-time match. It is counted with both sizes
                                                    // and stage "4" with status 2 is set in memory.
                                                    IsFileTransferred = true;
                                                    IncrementFilesTransferred(lngTraOrgSize, lngTraPrepSize);
                                                    objDTtransfer.Rows[i]["ProcessStage"] = "4";
                                                    objDTtransfer.Rows[i]["Status"] = 2;
                                                    WriteLogFile("STORED as : " + AppendBS(strSubFolder) + sStoreName.ToString() + " - (Comp.Size: " + lngTraPrepSize.ToString() + " Bytes)", gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                                    WriteLogFile("TRANSFERRED : " + sLocalFilePath.ToString() + " - (Orig.Size: " + lngTraOrgSize.ToString() + " Bytes)", gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                                    WriteLogFile("STORED SIZE: " + sFileName.ToString() + " - (Comp.Size: " + lngTraPrepSize.ToString() + " Bytes)", gCATEGORY_VERBOSE, gLOGMODE_DEFAULT);
                                                    WriteLogFile("FILE INTEGRITY VERIFIED: " + sFileName.ToString() + " - (Orig.Size: " + lngTraOrgSize.ToString() + " Bytes)", gCATEGORY_NORMAL, gLOGMODE_DEFAULT);
                                                    WriteLogFile("Trans.Size : " + lngFileSize.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                                    // mlngFilesTransferred is logged after the increment
                                                    // above, so the bracket shows the running count
                                                    // including this file.
                                                    WriteLogFile("File Transferred - [F.ID] = " + intFileID.ToString() + " - [FileName] = " + sFileName + "[" + mlngFilesTransferred.ToString() + "] - [Size] = " + lngTraOrgSize.ToString() + " - [P.Stage] = " + sProcessStage.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                                }
                                            }
                                            else
                                            {
                                                // The retry upload failed. lngFileSize still holds
                                                // the first verification's size, and that is what
                                                // the log lines report.
                                                IsFileTransferred = false;
                                                ClearCatalogTempforServerTransfer_MDB(strChkConnString, intFileID, bIsOverrideNGTransfer);
                                                if (bIsOverrideNGTransfer)
                                                {
                                                    WriteLogFile("StartTransfer(). --> State : 1", gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                                    WriteLogFile("StartTransfer(). --> lngFileSize : " + lngFileSize.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                                    WriteLogFile("StartTransfer(). --> lngTraPrepSize : " + lngTraPrepSize.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);

                                                    // Counters for files not transferred take the
                                                    // original size only, while successes take both
                                                    // sizes.
                                                    IncrementFilesNotTransferred(lngTraOrgSize);
                                                    WriteLogFile("File is not transferred. FileName : " + sStoreName.ToString() + " - (Comp.Size: " + lngTraPrepSize.ToString() + " Bytes)", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                                    WriteLogFile("FILE INTEGRITY VERIFIED FAILED: " + sFileName.ToString() + " - (Orig.Size: " + lngTraOrgSize.ToString() + " Bytes)", gCATEGORY_OFF, gLOGMODE_DEFAULT);
                                                    objDTtransfer.Rows[i]["ProcessStage"] = "3";
                                                    objDTtransfer.Rows[i]["Status"] = 1;
                                                    if (DBType == clsDBType.DBTYPE_MDB)
                                                    {
                                                        WriteException_MDB(strTransConnString, Convert.ToInt32(objDTtransfer.Rows[i]["SetNameID"].ToString()), objDTtransfer.Rows[i]["Extension"].ToString(),
                                                        objDTtransfer.Rows[i]["Filename"].ToString(), objDTtransfer.Rows[i]["Filename"].ToString()
                                                        , "FILE INTEGRITY VERIFIED FAILED.", 504);
                                                    }
                                                    else
                                                    {
                                                        WriteException_SQL(strTransConnString, Convert.ToInt32(objDTtransfer.Rows[i]["SetNameID"].ToString()), objDTtransfer.Rows[i]["Extension"].ToString(),
                                                    objDTtransfer.Rows[i]["Filename"].ToString(), objDTtransfer.Rows[i]["Filename"].ToString(), "FILE INTEGRITY VERIFIED FAILED.", 504);
                                                    }
                                                }
                                            }
                                        }
                                        else
                                        {
                                            // The first verification matched, so no delete or
                                            // retry takes place.
                                            IsFileTransferred = true;
                                            IncrementFilesTransferred(lngTraOrgSize, lngTraPrepSize);
                                            objDTtransfer.Rows[i]["ProcessStage"] = "4";
                                            objDTtransfer.Rows[i]["Status"] = 2;
                                            WriteLogFile("STORED as : " + AppendBS(strSubFolder) + sStoreName.ToString() + " - (Comp.Size: " + lngTraPrepSize.ToString() + " Bytes)", gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                            WriteLogFile("TRANSFERRED : " + sLocalFilePath.ToString() + " - (Orig.Size: " + lngTraOrgSize.ToString() + " Bytes)", gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                            WriteLogFile("STORED SIZE: " + sFileName.ToString() + " - (Comp.Size: " + lngTraPrepSize.ToString() + " Bytes)", gCATEGORY_VERBOSE, gLOGMODE_DEFAULT);
                                            WriteLogFile("FILE INTEGRITY VERIFIED: " + sFileName.ToString() + " - (Orig.Size: " + lngTraOrgSize.ToString() + " Bytes)", gCATEGORY_NORMAL, gLOGMODE_DEFAULT);
                                            WriteLogFile("Trans.Size : " + lngFileSize.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                            WriteLogFile("File Transferred - [F.ID] = " + intFileID.ToString() + " - [FileName] = " + sFileName + "[" + mlngFilesTransferred.ToString() + "] - [Size] = " + lngTraOrgSize.ToString() + " - [P.Stage] = " + sProcessStage.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                        }
                                    }
                                    else
                                    {
                                        // Without verification, the logs say "TRANSFERRED" at the
                                        // normal level instead of "FILE INTEGRITY VERIFIED".
                                        IsFileTransferred = true;
                                        IncrementFilesTransferred(lngTraOrgSize, lngTraPrepSize);
                                        objDTtransfer.Rows[i]["ProcessStage"] = "4";
                                        objDTtransfer.Rows[i]["Status"] = 2;
                                        WriteLogFile("STORED as : " + AppendBS(strSubFolder) + sStoreName.ToString() + " - (Comp.Size: " + lngTraPrepSize.ToString() + " Bytes)", gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                        WriteLogFile("TRANSFERRED : " + sLocalFilePath.ToString() + " - (Orig.Size: " + lngTraOrgSize.ToString() + " Bytes)", gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                        WriteLogFile("STORED SIZE: " + sFileName.ToString() + " - (Comp.Size: " + lngTraPrepSize.ToString() + " Bytes)", gCATEGORY_VERBOSE, gLOGMODE_DEFAULT);
                                        WriteLogFile("TRANSFERRED: " + sFileName.ToString() + " - (Orig.Size: " + lngTraOrgSize.ToString() + " Bytes)", gCATEGORY_NORMAL, gLOGMODE_DEFAULT);
                                        WriteLogFile("File Transferred - [F.ID] = " + intFileID.ToString() + " - [FileName] = " + sFileName
                                            + "[" + mlngFilesTransferred.ToString() + "] - [Size] = " + lngTraOrgSize.ToString() + " - [P.Stage] = " + sProcessStage.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                    }
                                    #endregion
                                }
                                else /* File Transfer Condition */
                                {
                                    // A Cancel after a failed upload breaks before the temp clear
                                    // below, so this row stays in the temp catalogue.
                                    if (BackupProgressStatus == "Cancel")
                                    {
                                        i = 0;
                                        objDTtransfer = null;
                                        if (UpdateDBTemp_MDB(ST_DBTempConnString, true))
                                        {
                                            ST_TransferStatus = "Completed";
                                        }
                                        break;
                                    }
                                    else if (BackupProgressStatus == "Pause")
                                    {
                                        // This row is finished here. The pause takes effect at the
                                        // top of the loop, before the next row.
                                    }
                                    // The temp clear runs for every failed upload that is not
                                    // cancelled, passing the row's own override flag.
                                    IsFileTransferred = false;
                                    ClearCatalogTempforServerTransfer_MDB(strChkConnString, intFileID, bIsOverrideNGTransfer);
                                    // Only an override row removes the partial server copy and is
                                    // recorded with error 604. Other rows are just cleared from
                                    // the temp catalogue.
                                    if (bIsOverrideNGTransfer)
                                    {
                                        try {
                                            // This uses the same connected-or-reconnect delete
                                            // pattern as the verification branch. A failure is
                                            // logged and the rest of the failure handling
                                            // continues.
                                            if (ftpClnt.Connected)
                                            {
                                                ftpClnt.Delete(AppendFS(sFTPDirectory, strSubFolder) + sStoreName);
                                            }
                                            else if (ConnectHSFTP()) { ftpClnt.Delete(AppendFS(sFTPDirectory, strSubFolder) + sStoreName); }
                                        }
                                        catch (Exception ex0) 
                                        {
                                            WriteLogFile("Excp(StartTransfer(ftpClnt)). Ex -- " + ex0.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                        }
                                        
                                        // The original size is counted as not transferred, just as
                                        // in the verification failures.
                                        IncrementFilesNotTransferred(lngTraOrgSize);
                                        WriteLogFile("File is not transferred. FileName : " + sStoreName.ToString() + " - (Comp.Size: " + lngTraPrepSize.ToString() + " Bytes)", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                        // This message names sStoreName, while the verification
                                        // failure messages name sFileName.
                                        WriteLogFile("FILE NOT TRANSFERRED: " + sStoreName.ToString() + " - (Orig.Size: " + lngTraOrgSize.ToString() + " Bytes)", gCATEGORY_OFF, gLOGMODE_DEFAULT);
                                        // This only marks the in-memory row, as in the other
                                        // failure paths.
                                        objDTtransfer.Rows[i]["ProcessStage"] = "3";
                                        objDTtransfer.Rows[i]["Status"] = 1;
                                        // In this branch, an override row with LPathID > 0 reaches
                                        // both this delete and the one below. The long-path record
                                        // is removed twice for the same id.
                                        if (lngPathID > 0)
                                        {
                                            if (DBType == clsDBType.DBTYPE_MDB)
                                            {
                                                DeleteLongPath256_MDB(strTransConnString, lngPathID);
                                            }
                                            else { DeleteLongPath256_SQL(lngPathID); }
                                        }

                                        if (DBType == clsDBType.DBTYPE_MDB)
                                        {
                                            // The message quotes FTPFileRetry twice, as the
                                            // attempts made and as the limit.
                                            WriteException_MDB(strTransConnString, Convert.ToInt32(objDTtransfer.Rows[i]["SetNameID"].ToString()), objDTtransfer.Rows[i]["Extension"].ToString(),
                                            objDTtransfer.Rows[i]["Filename"].ToString(), objDTtransfer.Rows[i]["Filename"].ToString(),
                                            "FILE NOT TRANSFERRED. Maximum retry count reached (" + FTPFileRetry.ToString() + " out of " + FTPFileRetry.ToString() + ")", 604);
                                        }
                                        else
                                        {
                                            WriteException_SQL(strTransConnString, Convert.ToInt32(objDTtransfer.Rows[i]["SetNameID"].ToString()), objDTtransfer.Rows[i]["Extension"].ToString(),
                                            objDTtransfer.Rows[i]["Filename"].ToString(), objDTtransfer.Rows[i]["Filename"].ToString(),
                                            "FILE NOT TRANSFERRED. Maximum retry count reached (" + FTPFileRetry.ToString() + " out of " + FTPFileRetry.ToString() + ")", 604);
                                        }
                                    }
                                }

                                // The long-path record is removed only for an override row that
                                // did not transfer. A normal failed row keeps it for the next run.
                                if (lngPathID > 0 && !IsFileTransferred)
                                {
                                    // A normal failed row keeps its long-path record, and its temp
                                    // entry was already cleared above.
                                    if (bIsOverrideNGTransfer)
                                    {
                                        if (DBType == clsDBType.DBTYPE_MDB)
                                        {
                                            DeleteLongPath256_MDB(strTransConnString, lngPathID);
                                        }
                                        else { DeleteLongPath256_SQL(lngPathID); }
                                    }
                                }

                                // IsFileTransferred is true only after one of the three success
                                // paths: a verified first upload, a verified retry, or an upload
                                // with verification off.
                                if (IsFileTransferred)
                                {
                                    if (DBType == clsDBType.DBTYPE_MDB)
                                    {
                                        // The row index is passed rather than the row itself, so
                                        // the catalogue insert reads from objDTtransfer. The table
                                        // must still hold this row at the same position here.
                                        if (InsertPrimaryCatalogforServerTransfer_MDB(strTransConnString, i))
                                        {
                                            // IsFileTransferred is already true on this path, so
                                            // only the empty-path test can skip the reset. The
                                            // long-path name, when there is one, is what is reset.
                                            if (!string.IsNullOrEmpty(sLocalFilePath) && IsFileTransferred)
                                            {
                                                // The archive bit is reset only after the catalogue
                                                // insert succeeds. A file whose insert fails keeps
                                                // its bit and is picked up by a later backup.
                                                ResetArchieveBit(sFileName);
                                            }

                                            try
                                            {
                                                // The staged copy is deleted only after the server
                                                // copy and the catalogue entry both exist. A delete
                                                // failure is logged and does not undo the transfer.
                                                if (System.IO.File.Exists(sLocalFilePath))
                                                {
                                                    // The staged copy is removed only when it still
                                                    // exists, so a copy that is already gone is not an
                                                    // error.
                                                    System.IO.File.Delete(sLocalFilePath);
                                                }
                                            }
                                            catch (Exception e1)
                                            {
                                                WriteLogFile("Excp(StartTransfer(File.Exists)). Ex -- " + e1.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                                WriteLogFile("StartTransfer(). -- sSourcePath : " + sLocalFilePath.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                            }
                                            //Updating Bit transfer Catlog
                                            if (ST_BitBackup)
                                            {
                                                // These defaults are what the patch call receives
                                                // when no patch row matches: empty names and zero
                                                // count and status.
                                                string sBasePatchName = "";
                                                string strPatchSetType = "";
                                                int iPatchCount = 0;
                                                int iPatchStatus = 0;

                                                // Patch rows are matched on the original Filename
                                                // column, not on the long-path name that may have
                                                // replaced sFileName above.
                                                EnumerableRowCollection<DataRow> selectedRows = from myRow in objDTpatch.AsEnumerable()
                                                                                                where myRow.Field<string>("FileName") == sFilePathforBitBackup
                                                                                                select myRow;

                                                // The query is deferred. It runs once for Any and
                                                // again for CopyToDataTable, and only the first
                                                // matching row is read.
                                                if (selectedRows != null && selectedRows.Any())
                                                {
                                                    // CopyToDataTable throws InvalidOperationException
                                                    // on an empty sequence, which is why Any is tested
                                                    // before it.
                                                    DataTable objFTPPatchDT = selectedRows.CopyToDataTable();
                                                    if (objFTPPatchDT != null)
                                                    {
                                                        if (objFTPPatchDT.Rows.Count > 0)
                                                        {
                                                            // A DBNull value is not null, so the ?? fallback
                                                            // never applies to these fields. Convert.ToString
                                                            // turns DBNull into an empty string.
                                                            sBasePatchName = Convert.ToString(objFTPPatchDT.Rows[0]["BasePatchName"] ?? "");
                                                            strPatchSetType = Convert.ToString(objFTPPatchDT.Rows[0]["LastBaseName"] ?? "");
                                                            // For example, a DBNull PatchCount gives 0, and a
                                                            // stored 3 gives 3. A non-numeric value would throw
                                                            // and end the run in the outer catch.
                                                            iPatchCount = objFTPPatchDT.Rows[0]["PatchCount"] == DBNull.Value ? 0 : Convert.ToInt32(objFTPPatchDT.Rows[0]["PatchCount"]);
                                                            iPatchStatus = objFTPPatchDT.Rows[0]["PatchStatus"] == DBNull.Value ? 0 : Convert.ToInt32(objFTPPatchDT.Rows[0]["PatchStatus"]);
                                                        }
                                                    }
                                                }

                                                // The LastBaseName column decides the action: "INS"
                                                // (compared without regard to case) inserts a new
                                                // patch record, and anything else, including an
                                                // empty or missing match, updates the existing one.
                                                if ((strPatchSetType.ToUpper() == "INS"))
                                                {
                                                    // The insert result is not used, so a failed patch
                                                    // insert does not stop the temp clear that follows.
                                                    if (InsertPatch_MDB(strTransConnString, SetID, sFilePathforBitBackup, strFileExtension, sBasePatchName, strPatchSetType, iPatchCount, iPatchStatus))
                                                    { }
                                                }
                                                else
                                                { UpdatePatch_MDB(strTransConnString, SetID, sFilePathforBitBackup, strFileExtension, sBasePatchName, strPatchSetType, iPatchCount, iPatchStatus, sFilePathforBitBackup); }
                                            }

                                            // The temp clear is skipped if the temp database file
                                            // has disappeared, and the row then stays listed
                                            // there.
                                            if (System.IO.File.Exists(AppendBS(SR_TempDBLocation) + SR_TempDBName))
                                            {
                                                // The flag is passed as true here, whatever the
                                                // row's override state, so a successful row is
                                                // always cleared from the temp catalogue.
                                                ClearCatalogTempforServerTransfer_MDB(strChkConnString, intFileID, true);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // The SQL branch follows the same order as the Access
                                        // branch: catalogue insert, archive bit reset, staged file
                                        // delete, patch update, then temp clear. It also passes
                                        // the row index into objDTtransfer.
                                        if (InsertPrimaryCatalogforServerTransfer_SQL(strTransConnString, i))
                                        {
                                            if (!string.IsNullOrEmpty(sLocalFilePath) && IsFileTransferred)
                                            {
                                                // The reset uses sFileName, so a long-path row
                                                // resets the file named by the long-path table.
                                                ResetArchieveBit(sFileName);
                                            }

                                            try
                                            {
                                                if (System.IO.File.Exists(sLocalFilePath))
                                                {
                                                    // A delete failure is logged and the steps after it
                                                    // still run, as in the Access branch.
                                                    System.IO.File.Delete(sLocalFilePath);
                                                }
                                            }
                                            catch (Exception e2)
                                            {
                                                WriteLogFile("Excp(StartTransfer(File.Exists)). Ex -- " + e2.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                                WriteLogFile("StartTransfer(). -- sSourcePath : " + sLocalFilePath.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                                            }
                                            //Updating Bit transfer Catlog
                                            if (ST_BitBackup)
                                            {
                                                string sBasePatchName = "";
                                                string strPatchSetType = "";
                                                int iPatchCount = 0;
                                                int iPatchStatus = 0;

                                                // The patch rows are matched on the raw Filename
                                                // column, with the same exact-equality rule as the
                                                // Access branch.
                                                EnumerableRowCollection<DataRow> selectedRows = from myRow in objDTpatch.AsEnumerable()
                                                                                                where myRow.Field<string>("FileName") == sFilePathforBitBackup
                                                                                                select myRow;
                                                if (selectedRows != null && selectedRows.Any())
                                                {
                                                    DataTable objAllPatchDT = selectedRows.CopyToDataTable();
                                                    if (objAllPatchDT != null)
                                                    {
                                                        if (objAllPatchDT.Rows.Count > 0)
                                                        {
                                                            sBasePatchName = Convert.ToString(objAllPatchDT.Rows[0]["BasePatchName"] ?? "");
                                                            strPatchSetType = Convert.ToString(objAllPatchDT.Rows[0]["LastBaseName"] ?? "");
                                                            // DBNull count and status become 0 here as well.
                                                            iPatchCount = objAllPatchDT.Rows[0]["PatchCount"] == DBNull.Value ? 0 : Convert.ToInt32(objAllPatchDT.Rows[0]["PatchCount"]);
                                                            iPatchStatus = objAllPatchDT.Rows[0]["PatchStatus"] == DBNull.Value ? 0 : Convert.ToInt32(objAllPatchDT.Rows[0]["PatchStatus"]);
                                                        }
                                                    }
                                                }

                                                if ((strPatchSetType.ToUpper() == "INS"))
                                                {
                                                    // The SQL insert takes the connection string, while
                                                    // the SQL update below takes none.
                                                    if (InsertPatch_SQL(strTransConnString, SetID, sFilePathforBitBackup, strFileExtension, sBasePatchName, strPatchSetType, iPatchCount, iPatchStatus))
                                                    { }
                                                }
                                                else
                                                { UpdatePatch_SQL(SetID, sFilePathforBitBackup, strFileExtension, sBasePatchName, strPatchSetType, iPatchCount, iPatchStatus, sFilePathforBitBackup); }
                                            }
                                            // Here, too, the temp entry is cleared with true only
                                            // if the temp database file still exists.
                                            if (System.IO.File.Exists(AppendBS(SR_TempDBLocation) + SR_TempDBName))
                                            {
                                                ClearCatalogTempforServerTransfer_MDB(strChkConnString, intFileID, true);
                                            }
                                        }
                                    }
                                }
                            }
                            else
                            {
                                // This branch runs when the staged file is missing, so nothing is
                                // uploaded for this row.
                                WriteLogFile("StartTransfer(). --> DBType = " + DBType.ToString(), gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                bool bFileExist = false;
                                if (DBType == clsDBType.DBTYPE_MDB)
                                {
                                    // The Access check uses the Filename column, while the SQL
                                    // check below uses StoreName. The two lookups key on different
                                    // values.
                                    bFileExist = CheckFileExist_MDB(strTransConnString, Convert.ToInt32(objDTtransfer.Rows[i]["SetNameID"].ToString()), objDTtransfer.Rows[i]["Filename"].ToString(), objDTtransfer.Rows[i]["Extension"].ToString());
                                    // When the lookup returns true, this branch writes no warning,
                                    // exception or count.
                                    if (bFileExist == false)
                                    {
                                        WriteLogFile("WARN: FILE NOT EXIST IN TEMP LOCATION. FILENAME = " + sFileName.ToString(), gCATEGORY_OFF, gLOGMODE_DEFAULT);
                                        // Error 404 records a staged file that is missing and has
                                        // no catalogue entry.
                                        WriteException_MDB(strTransConnString, Convert.ToInt32(objDTtransfer.Rows[i]["SetNameID"].ToString()), objDTtransfer.Rows[i]["Extension"].ToString(),
                                        objDTtransfer.Rows[i]["Filename"].ToString(), objDTtransfer.Rows[i]["Filename"].ToString()
                                        , "FILE NOT EXIST IN TEMP LOCATION.", 404);
                                        // The missing file is counted with its original size.
                                        IncrementFilesNotTransferred(lngTraOrgSize);
                                    }
                                }
                                else
                                {
                                    bFileExist = CheckFileExist_SQL(Convert.ToInt32(objDTtransfer.Rows[i]["SetNameID"].ToString()), objDTtransfer.Rows[i]["StoreName"].ToString(), objDTtransfer.Rows[i]["Extension"].ToString());
                                    if (bFileExist == false)
                                    {
                                        WriteLogFile("WARN: FILE NOT EXIST IN TEMP LOCATION. FILENAME = " + sFileName.ToString(), gCATEGORY_OFF, gLOGMODE_DEFAULT);
                                        WriteException_SQL(strTransConnString, Convert.ToInt32(objDTtransfer.Rows[i]["SetNameID"].ToString()), objDTtransfer.Rows[i]["Extension"].ToString(),
                                        objDTtransfer.Rows[i]["Filename"].ToString(), objDTtransfer.Rows[i]["Filename"].ToString()
                                        , "FILE NOT EXIST IN TEMP LOCATION.", 404);
                                        IncrementFilesNotTransferred(lngTraOrgSize);
                                    }
                                }

                                // Unlike the upload failures, the long-path record here is removed
                                // whatever the override flag, but only when the catalogue lookup
                                // failed.
                                if (bFileExist == false)
                                {
                                    if (lngPathID > 0)
                                    {
                                        if (DBType == clsDBType.DBTYPE_MDB)
                                        {
                                            DeleteLongPath256_MDB(strTransConnString, lngPathID);
                                        }
                                        else { DeleteLongPath256_SQL(lngPathID); }
                                    }
                                    // This debug line reports the local path that was checked,
                                    // including the subfolder.
                                    WriteLogFile("StartTransfer(). --> File not exist in temp location. Filename = " + sLocalFilePath + ". P.Stage (" + sProcessStage + ")", gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                    WriteLogFile("StartTransfer(). --> Org. Filename = " + sFileName, gCATEGORY_DEBUG, gLOGMODE_VERBOSE);
                                }

                                // A row whose staged file is missing always ends as not
                                // transferred. The exception record and the not-transferred count
                                // are written only when the catalogue lookup also fails.
                                IsFileTransferred = false;
                                // The stage and status change only in the in-memory row.
                                objDTtransfer.Rows[i]["ProcessStage"] = "3";
                                objDTtransfer.Rows[i]["Status"] = 1;
                                // The clear uses the row's own override flag, not the true used
                                // after a success.
                                ClearCatalogTempforServerTransfer_MDB(strChkConnString, intFileID, bIsOverrideNGTransfer);
                            }

                            if (strNpLog == "True" || strNpLog == "Trans")
                            {
                                // This marker is logged after the transfer work on a row, whatever
                                // its outcome, unless a break left the loop first.
                                WriteLogFile("StartTransfer(). --> 4.2", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                            }
                        }
                        if (strNpLog == "True" || strNpLog == "Trans")
                        {
                            // This marker is also logged after a Pause pass, once per poll.
                            WriteLogFile("StartTransfer(). --> 3.2", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                        }
                    }

                    if (strNpLog == "True" || strNpLog == "Trans")
                    {
                        // This marker is logged only when a queue was processed, and it is skipped
                        // when a break left the loop.
                        WriteLogFile("StartTransfer(). --> 2.3", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                    }
                }

                if (strNpLog == "True" || strNpLog == "Trans")
                {
                    // Both the queue path and the empty or null path reach this marker.
                    WriteLogFile("StartTransfer(). --> 1.4", gCATEGORY_OFF, gLOGMODE_VERBOSE);
                }

                try
                {
                    // After a normal loop end the table is disposed here. The empty catch also
                    // covers a table that was never loaded.
                    objDTtransfer.Dispose();
                    objDTtransfer = null;
                }
                catch (System.Exception)
                {
                }

                // This is reached after a normal loop end or a break. Only the catch below sets
                // "Error".
                ST_TransferStatus = "Completed";
                // The progress text is cleared on every path that leaves the try normally.
                sTransferProgress = "";
            }
            catch (Exception Ex)
            {
                // Only the exception message is logged, without its type or stack trace.
                WriteLogFile("Excp(StartTransfer()). Ex -- " + Ex.Message.ToString(), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                // The temp catalogue string holds only the provider, path and mode, so it is
                // logged unmasked.
                WriteLogFile("StartTransfer(). --> Batch ConnStrMDB : " + strChkConnString, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                // The SQL password is masked before the connection string is logged. An empty
                // password is left as is, because Replace with an empty search string would throw.
                WriteLogFile("StartTransfer(). --> Trans. ConnStr : " + (string.IsNullOrEmpty(SQLPassword) ? strTransConnString : strTransConnString.Replace(SQLPassword, "*****")), gCATEGORY_OFF, gLOGMODE_VERBOSE);
                // "Error" replaces any status set earlier in the try, including "Completed" from a
                // Cancel branch.
                ST_TransferStatus = "Error";
                sTransferProgress = "";
                try
                {
                    // The table is released here as well. A null table throws in Dispose, and the
                    // empty catch absorbs it.
                    objDTtransfer.Dispose();
                    objDTtransfer = null;
                }
                catch (System.Exception)
                {
                }
            }
            // The final status is logged after both the normal path and the error path.
            if (strNpLog == "True" || strNpLog == "Trans")
            {
                WriteLogFile("StartTransfer(). --> ST_TransferStatus : " + ST_TransferStatus, gCATEGORY_OFF, gLOGMODE_VERBOSE);
                WriteLogFile("StartTransfer(). --> End", gCATEGORY_OFF, gLOGMODE_VERBOSE);
            }
        }
        #endregion
    }
}
