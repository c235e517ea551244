/*
 * Restores one backed-up file: it finds the downloaded encrypted copy, decrypts it into the
 * strRefPath folder, then unzips it into a folder chosen by DestFileName. It records the result
 * path in the shared sUnZipFile field. Helpers then copy the extracted file into the folders
 * listed in objds256, creating long-path directories or falling back to a temp folder with a
 * numbered name. ApplyPatch drives the RestoreUIControl patch engine and polls it until it
 * finishes. PluginRestore unpacks plugin archives and hands them to the System State or Active
 * Directory restore. Progress and errors are reported through SubStatus on cRest or cCurrRestore
 * and through WriteLog.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Data;
using System.Data.SqlClient;
using RBSysLibNet82;
using Xceed.FileSystem;
using Xceed.Zip;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Experimental.IO;
using Microsoft.Win32;
using Restore.UIControls.Properties;


namespace Restore.UIControls
{
    public partial class Manager
    {
        /// <summary>
        /// Restores file from cloud 
        /// </summary>
        private bool RestoreFile_Old(cRestore cRest, string sFileName, string Key, string StoreName, int iEncryptMethod, long lngPatchType, string sPlugin, string sExt, string DestPath, bool bBase, ref string strUnZipFileName, ref string sFullBasePath, string strNewDestPath, bool bLocalFile, bool bCSFile, string sSubFolder)
        {
            // One CCryptoSys instance serves both decryption and the non-Xceed unzip calls made
            // later in this method.
            cCryptoSys CCryptoSysLocal = new cCryptoSys();
            Xceed.Zip.ZipArchive CopyFrom;
            Xceed.Zip.ZippedFile CopyFromFile;
            // FSys collects the Xceed progress and exception events; handlers are attached to it
            // only on the two Xceed extraction paths.
            Xceed.FileSystem.FileSystemEvents FSys = new Xceed.FileSystem.FileSystemEvents();
            Xceed.FileSystem.DiskFile CopyTo;
            string strFileName;
            string strFileToDecryptHome = "";
            string strExportPath = "";
            string strDecryptedFile = "";
            string strDestFile;
            bool bReturnVal = false;
            int iResult;
            string strCBCInitVectHex = "";
            bool bExist = true;
            object oFolder;
            string strBackupFolder = null;
            string strDef = null;
            string strDestPath = null;
            string strMsg = null;
            // A key that ends with this pad character is routed to the CCryptoSys unzip instead of
            // the Xceed one (see the check before decompression).
            char cKeyPadChar = '\u00db';
            strFileName = sFileName;
            strDecryptedFile = StoreName;
            strDestFile = DestPath;
            // These backup-directory fields are reloaded from cCurrRestore on every call, not from
            // the cRest argument, so both must describe the same restore.
            sLocalBackupDir = cCurrRestore.LocalPath;
            sCSBackupDir = cCurrRestore.CloudPath;
            if (bBase == true)
            {
                cRest.SubStatus = "Decrypting Base File...";
            }
            else
            {
                cRest.SubStatus = "Decrypting File...";
            }
            WriteLog("Decrypting File - " + sFileName, LogStatus.Detailed);
            // The length test keeps Substring(1, 10) in range, because it needs at least 11
            // characters. For example, an 11-character name compares its characters 1 through 10.
            if (strFileName.Length > 10)
            {
                // A name matching RBS_DB_ONHOST uses a fixed cache name ("backup!mdb." plus
                // cRest.Ext) and a fixed decrypt target under strRefPath; other names use
                // StoreName for both.
                if (strFileName.Substring(1, 10) == RBS_DB_ONHOST)
                {
                    // Source priority: the local backup folder when bLocalFile is set and the
                    // folder is known, else the cloud folder when the bCSBackup field is set, else
                    // the Cache folder. For example, sSubFolder "A" and StoreName "x.zqx" make
                    // Path.Combine yield "A\x.zqx" beneath the chosen backup folder.
                    if ((bLocalFile == true) && (sLocalBackupDir != ""))
                        strExportPath = AppendBS(sLocalBackupDir) + Path.Combine(sSubFolder, strDecryptedFile);
                    else if ((bCSBackup == true) && (sCSBackupDir != ""))
                        strExportPath = AppendBS(sCSBackupDir) + Path.Combine(sSubFolder, strDecryptedFile);
                    else
                        strExportPath = AppendBS(strRefPath) + "Cache\\backup!mdb." + cRest.Ext;
                    // strFileToDecryptHome is where the decrypted (still zipped) data is written,
                    // and it is the input to every unzip step below.
                    strFileToDecryptHome = AppendBS(strRefPath) + RBS_DB_ONHOST;
                }
                else
                {
                    if ((bLocalFile == true) && (sLocalBackupDir != ""))
                        strExportPath = AppendBS(sLocalBackupDir) + Path.Combine(sSubFolder, strDecryptedFile);
                    else if ((bCSBackup == true) && (sCSBackupDir != ""))
                        strExportPath = AppendBS(sCSBackupDir) + Path.Combine(sSubFolder, strDecryptedFile);
                    else
                        strExportPath = AppendBS(strRefPath) + "Cache\\" + strDecryptedFile + "." + sExt;
                    strFileToDecryptHome = AppendBS(strRefPath) + strDecryptedFile;
                }
            }
            else
            {
                //for imported patches
                if ((bLocalFile == true) && (sLocalBackupDir != ""))
                    strExportPath = AppendBS(sLocalBackupDir) + Path.Combine(sSubFolder, strDecryptedFile);
                else if ((bCSBackup == true) && (sCSBackupDir != ""))
                    strExportPath = AppendBS(sCSBackupDir) + Path.Combine(sSubFolder, strDecryptedFile);
                else
                    strExportPath = AppendBS(strRefPath) + "Cache\\" + strDecryptedFile + "." + sExt;
                strFileToDecryptHome = AppendBS(strRefPath) + strDecryptedFile;
            }

            // fEncrypt is the encrypted input. If it is missing, the method stops here without
            // touching the destination.
            FileInfo fEncrypt = new FileInfo(strExportPath);
            if (fEncrypt.Exists == false)
            {
                WriteLog("Unable to restore " + cCurrRestore.FileName + " due to file error(s).", LogStatus.Process);
                cRest.SubStatus = "Downloaded File doesn't Exist";
                return false;
            }
            // A zero-length download is neither decrypted nor unzipped. It is copied straight to
            // the destination, and because sUnZipFile is set, the final existence check decides
            // the result.
            if (fEncrypt.Length == 0)
            {
                strDestPath = AppendBS(strDestFile) + FileNameOnly(sFileName);
                sUnZipFile = strDestPath;
                try
                {
                    // Copy errors are swallowed on purpose: the File.Exists test right after
                    // reports a failed copy.
                    fEncrypt.CopyTo(strDestPath, true);
                }
                catch (Exception)
                { }
                WriteLog("DestFN.., " + strDestPath, LogStatus.Process);
                WriteLog("bLocalFile : " + bLocalFile.ToString(), LogStatus.Process);
                WriteLog("sLocalBackupDir : " + sLocalBackupDir, LogStatus.Process);
                WriteLog("bCSBackup : " + bCSBackup.ToString(), LogStatus.Process);
                WriteLog("sCSBackupDir : " + sCSBackupDir, LogStatus.Process);
                if (System.IO.File.Exists(strDestPath))
                {
                    // The downloaded source is deleted only when both bLocalFile and bCSBackup are
                    // set.
                    if ((bLocalFile == true) && (bCSBackup == true))
                    {
                        WriteLog("EncryptFN : " + strExportPath, LogStatus.Process);
                        System.IO.File.Delete(strExportPath);
                    }
                }
                else
                {
                    WriteLog("*** Unable to copy zero-size file, FILE: " + strExportPath, LogStatus.Process);
                    cRest.SubStatus = "Unable to copy zero-size file";
                }
            }
            else
            {
                // RBSEncryption only breaks here and is handled by the serialized block below.
                // NoEncryption is a plain copy. Every other value goes to the CCryptoSys file
                // decryptor.
                switch (iEncryptMethod)
                {
                    case (int)EncryptMethod.RBSEncryption:
                        break;
                    case (int)EncryptMethod.NoEncryption:
                        try
                        {
                            fEncrypt.CopyTo(strFileToDecryptHome, true);
                        }
                        catch (Exception ex)
                        {
                            WriteLog("Error in decrypting file, File:" + cCurrRestore.FileName + " Error=" + ex.Message, LogStatus.Process);
                        }
                        // The extract count is set to the encrypted length even if the copy threw;
                        // a missing output is caught by the File.Exists check after the switch.
                        cRest.ExtractCompleted = fEncrypt.Length;
                        break;
                    default:
                        // The CCryptoSys method index is the enum value minus 2. For example, an
                        // iEncryptMethod of 5 is passed as 3.
                        short iMethod = Convert.ToInt16(iEncryptMethod - 2);
                        // The hex form of Key is passed as the initialization-vector argument.
                        strCBCInitVectHex = CCryptoSysLocal.StringToHex(ref Key);
                        try
                        {
                            // bExist is passed by reference for two separate parameters of this
                            // overload.
                            bReturnVal = CCryptoSysLocal.DecryptFile(ref iMethod, ref strExportPath, ref strFileToDecryptHome, ref bExist, ref strCBCInitVectHex, ref bExist);
                            // This overload's false return is handled as completion and true as an
                            // error, the opposite of the int-returning RBS overload below.
                            if (bReturnVal == false)
                            {
                                WriteLog("fEncrypt 2 : " + fEncrypt, LogStatus.Process);
                                // FileInfo.ToString returns the path it was built with, so this
                                // matches ".zqx" anywhere in the full path, not only in the
                                // extension.
                                if ((bLocalFile == true) && (bCSBackup == true) && fEncrypt.Exists)
                                {
                                    if (fEncrypt.ToString().Contains(".zqx"))
                                        fEncrypt.Delete();
                                }
                                if (bBase == true)
                                {
                                    // Base files record progress in bExtractCompleted; other files
                                    // record it in ExtractCompleted.
                                    cRest.bExtractCompleted = fEncrypt.Length;
                                    cRest.SubStatus = "Base File Decryption Completed.";
                                }
                                else
                                {
                                    cRest.ExtractCompleted = fEncrypt.Length;
                                    cRest.SubStatus = "Decryption Completed.";
                                }
                            }
                            else
                            {
                                WriteLog("*** Decryption of " + strDestPath + " failed - Error Code: " + bReturnVal, LogStatus.Process);
                                if (bBase == true)
                                {
                                    cRest.SubStatus = "Error in Decrypting Base File.";
                                    return false;
                                }
                                else
                                {
                                    cRest.SubStatus = "Error in Decrypting File.";
                                    return false;
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // An exception here is only logged. Control falls through to the
                            // existence check on the decrypted file, which turns it into a
                            // failure.
                            WriteLog("Error in Decrypting file, File:" + cCurrRestore.FileName + " Error= " + ex.Message, LogStatus.Process);
                        }

                        break;
                }

                // RBS decryption runs one call at a time across users of bBlockingDecryption; a
                // waiter polls the flag every 100 ms.
                if (iEncryptMethod == (int)EncryptMethod.RBSEncryption)
                {
                    while (bBlockingDecryption == true)
                    {
                        WriteLog("Delay 0.1");
                        Thread.Sleep(100);
                    }

                    // The flag is cleared both after a normal return and in the catch, so a
                    // throwing decrypt does not leave later callers looping.
                    bBlockingDecryption = true;
                    try
                    {
                        // This overload returns 0 on success and places error text in strDef.
                        iResult = CCryptoSysLocal.DecryptFile(strExportPath, strFileToDecryptHome, Key, ref strDef);
                        bBlockingDecryption = false;
                        if (iResult == 0)
                        {
                            WriteLog("fEncrypt 1 : " + fEncrypt, LogStatus.Process);
                            if ((bLocalFile == true) && (bCSBackup == true) && fEncrypt.Exists)
                            {
                                if (fEncrypt.ToString().Contains(".zqx"))
                                    fEncrypt.Delete();
                            }
                            if (bBase == true)
                            {
                                cRest.bExtractCompleted = fEncrypt.Length;
                                cRest.SubStatus = "Base File Decryption Completed.";
                            }
                            else
                            {
                                cRest.ExtractCompleted = fEncrypt.Length;
                                cRest.SubStatus = "Decryption Completed.";
                            }
                        }
                        else
                        {
                            WriteLog("*** Decryption of " + strDestPath + " failed - Error Code: " + iResult.ToString() + " Error: " + strDef, LogStatus.Process);
                            if (bBase == true)
                            {
                                cRest.SubStatus = "Error in Decrypting Base File.";
                                return false;
                            }
                            else
                            {
                                cRest.SubStatus = "Error in Decrypting File.";
                                return false;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        bBlockingDecryption = false;
                        WriteLog("Error in Decrypting file, File:" + cCurrRestore.FileName + " Error=" + ex.Message, LogStatus.Process);
                    }
                }
                // This check covers every encryption method: a missing decrypted file ends the
                // restore before any unzip is tried.
                if (File.Exists(strFileToDecryptHome) == false)
                {
                    cRest.SubStatus = "Error in Decrypting File.";
                    WriteLog("Error in Decrypting file, Decrypted File doesn't Exist", LogStatus.Process);
                    return false;
                }
                // A patch type of 1 marks the base file and only changes the status text.
                if (lngPatchType == 1)
                {
                    cRest.SubStatus = "Decompressing Base file...";
                }
                else
                {
                    cRest.SubStatus = "Decompressing file...";
                }
                //if the Key or the password has a extended u character then
                // ASBackup ZIP will find problems
                strDef = cKeyPadChar.ToString();
                // CCryptoSys handles the unzip when the key ends with the pad character, when
                // HasUnicodeChar finds any character code above 125, or when the original size
                // exceeds 4,294,967,296 bytes (2^32). Every other case goes to the Xceed path
                // below.
                if (Key.EndsWith(strDef) || HasUnicodeChar(Key) || cRest.OrigSize > 4.294967296E+09)
                {
                    try
                    {
                        // This path builds its folder from strNewDestPath; the fallback in the
                        // catch uses DestPath instead.
                        strDestPath = DestFileName(lngPatchType, sPlugin, cRest.File, strNewDestPath, bBase, cCurrRestore.DependentFolder);
                        // Plugin restores and patch types above 1 unzip without stored paths, and
                        // the result is the destination plus the file name of cRest.FileName.
                        // Otherwise Unzip reports the stored folder in strBackupFolder, which is
                        // joined to the destination.
                        if ((sPlugin != null && sPlugin != "") || cRest.PatchType > 1)
                        {
                            bReturnVal = CCryptoSysLocal.Unzip_Nopath(strFileToDecryptHome, strDestPath, Key, ref strBackupFolder, ref sFullBasePath, ref strMsg);
                            sUnZipFile = Path.Combine(strDestPath, FileNameOnly(cRest.FileName));
                            strUnZipFileName = sUnZipFile;
                        }
                        else
                        {
                            bReturnVal = CCryptoSysLocal.Unzip(strFileToDecryptHome, strDestPath, Key, ref strBackupFolder, ref sFullBasePath, ref strMsg);
                            sUnZipFile = Path.Combine(strDestPath, strBackupFolder);
                            strUnZipFileName = sUnZipFile;
                        }
                        // A false return from either unzip call is final and is not retried
                        // through Xceed.
                        if (bReturnVal == false)
                        {
                            cRest.SubStatus = "Error in decompressing file, Error: " + strMsg;
                            WriteLog("Error in decompressing file, File: " + cCurrRestore.FileName + " Error: " + strMsg, LogStatus.Process);
                            return false;
                        }
                    }
                    catch (Exception ex)
                    {
                        // If the CCryptoSys unzip throws, extraction is retried with Xceed into
                        // the DestPath-based folder.
                        strDestPath = DestFileName(lngPatchType, sPlugin, cRest.File, DestPath, bBase, cCurrRestore.DependentFolder);
                        FSys.ByteProgression += new Xceed.FileSystem.ByteProgressionEventHandler(zEvents_ByteProgression);
                        FSys.ItemProgression += new Xceed.FileSystem.ItemProgressionEventHandler(zEvents_ItemProgression);
                        FSys.ItemException += new Xceed.FileSystem.ItemExceptionEventHandler(zEvents_ItemException);
                        // bBase is boxed and passed as the user-data argument of CopyTo alongside
                        // the event handlers.
                        oFolder = bBase;
                        try
                        {
                            CopyFrom = new ZipArchive(new DiskFile(strFileToDecryptHome));
                            CopyFrom.DefaultDecryptionPassword = Key;
                            DiskFolder CopyToFold = new DiskFolder(strDestPath);
                            sFullBasePath = CopyFrom.Comment;
                            // Every zipped entry is copied onto this one DiskFile with overwrite
                            // on. With several entries the last one remains, and sFullBasePath
                            // ends as that entry's comment.
                            CopyTo = new DiskFile(AppendBS(strDestPath) + FileNameOnly(sFileName));
                            foreach (AbstractFile CopyFromtF in CopyFrom.GetFiles(true))
                            {
                                CopyFromFile = (Xceed.Zip.ZippedFile)CopyFromtF;
                                //Copy the file, using all its events.
                                CopyFromFile.CopyTo(FSys, oFolder, CopyTo, true);
                                sUnZipFile = AppendBS(strDestPath) + FileNameOnly(sFileName);
                                strUnZipFileName = sUnZipFile;
                                sFullBasePath = CopyFromFile.Comment;
                            }
                            bReturnVal = true;
                        }
                        catch (Exception)
                        {
                            bReturnVal = false;
                        }
                        // The status joins strMsg from the CCryptoSys attempt with the message of
                        // the exception that triggered this fallback.
                        if (bReturnVal == false)
                        {
                            cRest.SubStatus = "Error in decompressing file, Error: " + strMsg + ": " + ex.Message;
                            WriteLog("Error in decompressing file,  Filename: " + cCurrRestore.FileName + " ErrorMessage: " + strMsg + ": " + ex.Message, LogStatus.Process);
                            return false;
                        }
                    }
                }
                else
                {
                    // The default route: Xceed extraction with the archive password set to Key,
                    // writing under the folder from DestFileName.
                    strDestPath = DestFileName(lngPatchType, sPlugin, cRest.File, DestPath, bBase, cCurrRestore.DependentFolder);
                    FSys.ByteProgression += new Xceed.FileSystem.ByteProgressionEventHandler(zEvents_ByteProgression);
                    FSys.ItemProgression += new Xceed.FileSystem.ItemProgressionEventHandler(zEvents_ItemProgression);
                    FSys.ItemException += new Xceed.FileSystem.ItemExceptionEventHandler(zEvents_ItemException);
                    oFolder = bBase;
                    try
                    {
                        // The archive comment is read into sFullBasePath first, and then each
                        // entry's comment replaces it inside the loop.
                        CopyFrom = new ZipArchive(new DiskFile(strFileToDecryptHome));
                        CopyFrom.DefaultDecryptionPassword = Key;
                        DiskFolder CopyToFold = new DiskFolder(strDestPath);
                        sFullBasePath = CopyFrom.Comment;
                        CopyTo = new DiskFile(AppendBS(strDestPath) + FileNameOnly(sFileName));
                        foreach (AbstractFile CopyFromtF in CopyFrom.GetFiles(true))
                        {
                            CopyFromFile = (Xceed.Zip.ZippedFile)CopyFromtF;
                            //Copy the file, using all its events.
                            CopyFromFile.CopyTo(FSys, oFolder, CopyTo, true);
                            sUnZipFile = AppendBS(strDestPath) + FileNameOnly(sFileName);
                            strUnZipFileName = sUnZipFile;
                            sFullBasePath = CopyFromFile.Comment;
                        }
                    }
                    catch (Exception ex)
                    {
                        cRest.SubStatus = "Error in decompressing file, Error: " + ex.Message;
                        WriteLog("Error in decompressing file,  File: " + cCurrRestore.FileName + " Error: " + ex.Message, LogStatus.Process);
                        return false;
                    }
                }
            }
            // Success is judged only by whether the sUnZipFile field points at an existing file.
            // Every branch that can reach this point has to set that field: the zero-size copy, both
            // CCryptoSys unzip calls and both Xceed copies do.
            if (System.IO.File.Exists(sUnZipFile))
            {
                WriteLog("CompressedFN 1 : " + strFileToDecryptHome, LogStatus.Process);
                // The decrypted intermediate is removed only after a successful extract, and only
                // when both bLocalFile and bCSBackup are set.
                if (System.IO.File.Exists(strFileToDecryptHome))
                {
                    if ((bLocalFile == true) && (bCSBackup == true))
                        System.IO.File.Delete(strFileToDecryptHome);
                }
                if (bBase == true)
                {
                    cRest.SubStatus = "Base File Decompression Completed.";
                }
                else
                {
                    cRest.SubStatus = "Decompression Completed.";
                }
                WriteLog("File Successfully Deompressed, " + sUnZipFile, LogStatus.Detailed);
                return true;
            }
            else
            {
                // Reached when no branch produced a file at sUnZipFile, including a zero-size copy
                // that failed.
                if (bBase == true)
                {
                    cRest.SubStatus = "Error in Decompressing Base File.";
                }
                else
                {
                    cRest.SubStatus = "Error in Decompressing File.";
                }
                WriteLog("Error in Decompressing file, " + sUnZipFile, LogStatus.Process);
                return false;
            }
        }
        /// <summary>
        /// Moves the extracted files to original path
        /// </summary>
        private void MoveFilesToOrgLocation(string strSFold, string strsFil)
        {
            // sDTLoc keeps the folder holding the extracted file, and sDPathNew is the chosen
            // restore root.
            sDTLoc = strSFold;
            string strSelectedFolder = "", strSourcePath = "", strSPath = "", strDPath = "";
            strSelectedFolder = sDPathNew;
            objdsTempPath = GetTempPath();
            // Each objds256 row gives an original folder (column 1) and a target file name (column
            // 2); columns 3 and 4 give the source folder and name used by the temp-folder
            // fallback.
            if (objds256 != null && objds256.Rows.Count > 0)
            {
                for (int inc = 0; inc < objds256.Rows.Count; ++inc)
                {
                    strSourcePath = objds256.Rows[inc].ItemArray[1].ToString();
                    strSourcePath = AppendBS(strSelectedFolder) + strSourcePath.Replace(Path.GetPathRoot(strSourcePath.Replace(@"file:///",String.Empty)), "");
                    // The same extracted file strsFil is the source for every row.
                    strSPath = AppendBS(strSFold) + strsFil;
                    strDPath = AppendBS(strSourcePath) + objds256.Rows[inc].ItemArray[2];
                    WriteLog("ALEX strSourceFolder : " + strSourcePath, LogStatus.Process);

                    WriteLog("ALEX strSPath : " + strSPath, LogStatus.Process);
                    WriteLog("ALEX strDPath : " + strDPath, LogStatus.Process);
                    if (LongPathFile.Exists(strSPath) && strDPath != "")
                    {
                        // Into an existing folder the file is copied and the source kept, so later
                        // rows can copy it again. After CreateNewDir makes the folder, the source
                        // is deleted, so later rows find it missing and skip.
                        if (LongPathDirectory.Exists(strSourcePath))
                        {
                            LongPathFile.Copy(strSPath, strDPath, true);
                        }
                        else if (CreateNewDir(strSourcePath))
                        {
                            LongPathFile.Copy(strSPath, strDPath, true);
                            LongPathFile.Delete(strSPath);
                        }
                            else if (objdsTempPath != null && objdsTempPath.Rows.Count > 0)
                            {
                                // The fallback uses only the first row of the temp-path table and
                                // a "LongFileName_Restore" subfolder, created if needed.
                                string strTempPath = objdsTempPath.Rows[0].ItemArray[0].ToString();
                                strTempPath = AppendBS(strTempPath) + "LongFileName_Restore";
                                if (!(Directory.Exists(strTempPath)))
                                {
                                    Directory.CreateDirectory(strTempPath);
                                }
                                string strNewFileName = "";
                                string strSourceFileName;
                                
                                // FileNameCreation reads strDFleName and intDFleCNT, so both are
                                // set before the call; resetting the counter restarts numbering at
                                // 1 for each row.
                                strDFleName = objds256.Rows[inc].ItemArray[2].ToString();
                                strNewFileName = FileNameCreation(strTempPath, strsFil);
                                intDFleCNT = 0;
                                // This fallback copies from the row's columns 3 and 4, not from
                                // strSPath, and deletes that source afterward.
                                strSourceFileName = AppendBS(objds256.Rows[inc].ItemArray[3].ToString()) + objds256.Rows[inc].ItemArray[4].ToString();
                                LongPathFile.Copy(strSourceFileName, AppendBS(strTempPath) + strNewFileName, true);
                                LongPathFile.Delete(strSourceFileName);
                            }
                        }
                }

            }
        }
        /// <summary>
        /// Generates the new filename
        /// </summary>
        private string FileNameCreation(string strFolderName, string strFileName)
        {
            // The result comes back through the field strDFName. If strFileName is free in the
            // folder it is returned as is; otherwise numbered names built from strDFleName are
            // tried. For example, "report.txt" taken gives "report(1).txt", then "report(2).txt".
            string strFleName = null;
            string strOnlyFileName = "";
            if (!string.IsNullOrEmpty(strFileName))
            {
                if (CheckFileAlreayExists(AppendBS(strFolderName) + strFileName))
                {
                    string strExteNsion = "";
                    strExteNsion = Path.GetExtension(strDFleName);
                    // Replace removes every occurrence of the extension text, not only the
                    // trailing one.
                    strOnlyFileName = strExteNsion == "" ? strDFleName : strDFleName.Replace(strExteNsion, "");
                    intDFleCNT = intDFleCNT + 1;
                    strDFName = strOnlyFileName + "(" + intDFleCNT.ToString() + ")" + strExteNsion;
                    // The nested call's return value is dropped. The free name reaches the caller
                    // because the deepest call stores it in strDFName before returning.
                    FileNameCreation(strFolderName, strDFName);
                }
                else
                {
                    strDFName = strFileName;
                    strFleName = strFileName;
                    return strFleName;
                }
            }
            // A null or empty strFileName returns whatever strDFName already holds.
            return strDFName;
        }

        /// <summary>
        /// Returns whether the file exist with the restored path already exists or not
        /// </summary>
        private bool CheckFileAlreayExists(string strFileName)
        {
            // Null or empty input is treated as not existing. Otherwise LongPathFile is used, so
            // paths beyond the normal length limit can be tested.
            if (string.IsNullOrEmpty(strFileName))
            {
                return false;
            }
                else if (LongPathFile.Exists(strFileName))
                {
                    return true;
                }
            return false;
        }
        /// <summary>
        /// Creates new folder if the same path doesn't exist.
        /// And returns if folder creation is failed.
        /// </summary>
        private bool CreateNewDir(string sPat)
        {
            try
            {
                string strAppendPath = "";

                // The path is split on the directory separator, and each prefix is created in turn
                // with LongPathDirectory. For example, "E:\R\Data" yields "E:", "R", "Data", and
                // two prefixes ending in "R" and "Data" are created.
                string[] strArrDirPath = sPat.Split(Path.DirectorySeparatorChar);

                if ((strArrDirPath != null) && (strArrDirPath.Length > 0))
                {
                    if (strArrDirPath.Length == 1)
                    {
                        // A single segment means there is no parent to build, so nothing is
                        // created and success is reported.
                        return true;
                    }
                    else
                    {
                        for (int inc = 0; inc < strArrDirPath.Length; inc++)
                        {

                            if (strArrDirPath[inc] != "")
                            {
                                // The first segment is joined with the second before the first
                                // create, and inc++ then skips the second segment so it is not
                                // appended twice. Empty segments from doubled or trailing
                                // separators are skipped.
                                if (inc == 0)
                                {
                                    strAppendPath = AppendBS(strArrDirPath[0].ToString()) + strArrDirPath[1].ToString();
                                    LongPathDirectory.Create(strAppendPath);
                                    inc++;
                                }
                                else
                                {
                                    strAppendPath = AppendBS(strAppendPath) + strArrDirPath[inc].ToString();
                                    LongPathDirectory.Create(strAppendPath);
                                }
                            }
                        }
                        return true;
                    }
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                // Any exception yields false, which sends MoveFilesToOrgLocation to its
                // temp-folder fallback.
                return false;
            }
        } 
        private string chr(int p)
        {
            throw new Exception("The method or operation is not implemented.");
        }




        /// <summary>
        /// Picks an unzip folder from the patch type, then the plugin name, defaulting to the first
        /// three characters of strDest (for example "D:\Data" gives "D:\"), so strDest needs at
        /// least three characters. The choice applies only when strRDest is not null.
        /// </summary>
        private string UnzipPath(long lngPatchType, string sPlugin, string cExchFile, string strDest, string strRDest)
        {
            string strRet;
            strRet = strDest.Substring(0, 3);
            if (strRDest != null)
            {
                if (lngPatchType == 1)
                {
                    strRet = AppendBS(strPatchRefPath);
                }
                else if (lngPatchType == 2)
                {
                    strRet = AppendBS(strPatchRefPath) + "Restore\\";
                }
                else if (sPlugin == "System State")
                {
                    strRet = AppendBS(strRefPath) + "System State\\";
                }
                else if (sPlugin == "Active Directory")
                {
                    strRet = AppendBS(strRefPath) + "Active Directory\\";
                }
                else if (sPlugin == "SQL Server")
                {
                    strRet = AppendBS(strRefPath) + "SQL Server\\";
                }
                else if (sPlugin == "Exchange Server")
                {
                    strRet = AppendBS(strRefPath) + "Exchange Server\\" + cExchFile;
                }
                else if (sPlugin.Length >= 15)
                {
                    if (sPlugin.Substring(0, 15) == "Exchange Server")
                    {
                        strRet = AppendBS(strRefPath) + "Exchange Server\\";
                    }
                }
                else
                {
                    strRet = strRDest;
                }
            }
            return strRet;
        }
        /// <summary>
        /// Chooses the extraction folder. Base restores and the "Full" dependent folder go to
        /// strPatchRefPath, other dependent folders and patch type 2 go to its Restore subfolder,
        /// and plugin restores go to named folders under strRefPath. Anything unmatched keeps
        /// strDest.
        /// </summary>
        private string DestFileName(long lngPatchType, string sPlugin, string cExchFile, string strDest, bool bBaseRestore, string strDepFolder)
        {
            string strRet;
            strRet = strDest;
            if ((lngPatchType == 1 && bBaseRestore != false) || strDepFolder == "Full")
            {
                // Only when DisAES256 is "False", EncryptMethod is 7 and no base file exists is
                // the base restore sent to the root of strPatchRefPath instead of the folder
                // itself.
                if (DisAES256 == "False")
                {
                    if (cCurrRestore.EncryptMethod == 7)
                    {
                        if (!cCurrRestore.bBaseExists)
                        {
                            strRet = AppendBS(strPatchRefPath);
                            strRet = Path.GetPathRoot(strRet);
                        }
                        else
                        {
                            strRet = AppendBS(strPatchRefPath);
                        }
                    }
                    else
                    {
                        strRet = AppendBS(strPatchRefPath);
                    }
                }
                else
                {
                    strRet = AppendBS(strPatchRefPath);
                }
            }
            else if (lngPatchType == 2 || (strDepFolder != "Full" && strDepFolder != "" && strDepFolder != null))
            {
                strRet = AppendBS(strPatchRefPath) + "Restore\\";
            }
            else if (sPlugin == "System State")
            {
                strRet = AppendBS(strRefPath) + "System State\\SysState\\";
            }
            else if (sPlugin == "Active Directory")
            {
                strRet = AppendBS(strRefPath) + "Active Directory\\ActDir\\";
            }
            else if (sPlugin == "Active Directory(VSS)")
            {
                strRet = AppendBS(strRefPath) + "Active Directory(VSS)\\";
            }
            else if (sPlugin == "Exchange Server(VSS)")
            {
                strRet = AppendBS(strRefPath) + "Exchange Server(VSS)\\";
            }
            else if (sPlugin == "Exchange Server-Database Level")
            {
                strRet = AppendBS(strRefPath) + "Exchange Server(VSS)\\";
            }
            else if (sPlugin == "SQL Server")
            {
                strRet = AppendBS(strRefPath) + "SQL Server\\";
            }
            else if (sPlugin == "SharePoint")
            {
                strRet = AppendBS(strRefPath) + "SharePoint\\";
            }
            else if (sPlugin == "Exchange Server")
            {
                strRet = AppendBS(strRefPath) + "Exchange Server\\" + cExchFile;
            }
            else if (sPlugin != null && sPlugin.Length >= 15)
            {
                if (sPlugin.Substring(0, 15) == "Exchange Server")
                {
                    strRet = AppendBS(strRefPath) + "Exchange Server\\" + cExchFile;
                }
            }
            else if ((lngPatchType == 1 && bBaseRestore == false) || strDepFolder == "")
            {
                if (cCurrRestore.bBaseExists == false && cCurrRestore.EncryptMethod == 7)
                {
                    strRet = AppendBS(strPatchRefPath);
                    strRet = Path.GetPathRoot(strRet);
                }
            }
            try
            {
                // A result with more than one colon falls back to strDest. For example,
                // "C:\Ref\Exchange Server\D:\x" has two. The catch covers a null result, whose
                // Split throws.
                if (strRet.Split(':').Length - 1 > 1)
                {
                    strRet = strDest;
                }
            }
            catch
            {

            }
            return strRet;
        }

       

        public static string ConvertSPWebsite(string strInput, bool bConverttoWebSite)
        {
            string strRet = strInput;
            try
            {
               
                if(bConverttoWebSite) 
                {
                    strRet = strInput.Replace("%1", @":");
                    strRet = strRet.Replace("%2", @"/");
                    strRet = strRet.Replace("%3", @"\");
                    strRet = strRet.Replace("%4", @"?");
                }    
                else
                {
                    strRet = strInput.Replace(@":", "%1");
                    strRet = strRet.Replace("/", "%2");
                    strRet = strRet.Replace("\\", "%3");
                    strRet = strRet.Replace("?", "%4");
                }
            }
            catch(Exception ex)
            {
                WriteLog("Error in ConvertSpWebsite, Error: " + ex.Message, LogStatus.Process);
            }
            return strRet;
        }
        /// <summary>
        /// Returns true at the first character whose code is above 125, which includes '~' (126) as
        /// well as every non-ASCII character. For example, "ab~" is true and "Pass1" is false. A
        /// null key throws inside the try and gives false.
        /// </summary>
        public static bool HasUnicodeChar(string strKey)
        {
            bool bResult = false;
            try
            {
                foreach (var cur in strKey.ToCharArray())
                {
                    int val = (int)cur;
                    if (val > 125)
                    {
                        return true;
                    }
                }
            }
            catch (Exception ex) { }
            return bResult;
        }
        private bool ApplyPatch(string strSource, string strPatch, string strDest, double dblOrigSize, double dblBaseOrigSize)
        {
            Boolean bReturnVal = false;
            bool bCheckFlg = false;
            long lngPatchVal;
            RegistryKey remoteKey;
            RegistryKey localKey = Registry.LocalMachine;
            remoteKey = localKey.OpenSubKey(REG_CLIENT_SETTINGS);
            // When the Priority value is absent, the default "0" converts to 0.
            Object objPriorityVal = remoteKey.GetValue("Priority", "0");
            int iPriorityVal = Convert.ToInt32(objPriorityVal);
            try
            {
                // Threaded mode is enabled before the patch starts. After a 100 ms pause the
                // running status is read: a negative value is an error, 65535 or more means done,
                // and anything between is rechecked every second with no time limit.
                RestoreUIControl.PwaEnableThreadMode(1);
                RestoreUIControl.PwaApplyPatch(strPatch, strSource, strDest);
                WriteLog("Delay 0.1");
                Thread.Sleep(100);

                lngPatchVal = RestoreUIControl.PwaGetRunningStatus();
                while (bCheckFlg == false)
                {
                    if (lngPatchVal < 0)
                    {
                        cCurrRestore.SubStatus = "Error on Applying Patch: couldn't apply patch, ERROR CODE: " + lngPatchVal + " Filename: " + cCurrRestore.FileName;
                        /// 1. patch aborted with error status
                        return false;
                    }
                    if (lngPatchVal >= 65535)
                    {
                        /// 2. patch is completed successfullly, restored file exists
                        FileInfo fDestFil = new FileInfo(strDest);
                        // Success needs the output file to exist and be non-empty, unless either
                        // original size is zero, where an empty result is expected.
                        if (fDestFil.Exists == true && (fDestFil.Length > 0 || dblOrigSize == 0 || dblBaseOrigSize == 0))
                        {
                            WriteLog("Delay 1");
                            Thread.Sleep(1000);
                            bCheckFlg = true;
                            bReturnVal = true;
                            // The patch and base inputs are deleted only when cCurrRestore says
                            // they did not already exist; a failed delete is ignored.
                            if (!cCurrRestore.bPatchExists)
                            {
                                try
                                {
                                    WriteLog("Deleting(strPatch) - " + strPatch);
                                    File.Delete(strPatch);
                                }
                                catch (Exception ex)
                                { }
                            }
                            if (!cCurrRestore.bBaseExists)
                            {
                                try
                                {
                                    WriteLog("Deleting(strSource) - " + strSource);
                                    File.Delete(strSource);
                                }
                                catch (Exception ex)
                                { }
                            }
                        }
                        else
                        {
                            ///3. patch is completed successfullly, But restored file doesnt exists
                            cCurrRestore.SubStatus = "Error on Applying Patch: restored file doesn't exist, Filename: " + cCurrRestore.FileName;
                            // The loop ends here with bReturnVal still false, so the method
                            // reports failure with the status set above.
                            bCheckFlg = true;
                        } 
                    }
                    else
                    {
                        WriteLog("Delay 1");
                        Thread.Sleep(1000);
                        lngPatchVal = RestoreUIControl.PwaGetRunningStatus();
                    }
                }
                
            }
            catch (Exception ex)
            {
                // An exception from the patch engine calls becomes a status message and false.
                cCurrRestore.SubStatus = "Error in applying Patch to the Base File, File: " + cCurrRestore.FileName + " Error: " + ex.Message;
                return false;
            }
            return bReturnVal;
        }


        private bool PluginRestore(string sPlugin, string sPluginS, string sFileName)
        {
            // Files are unpacked into strRefPath\<plugin>\<sPluginS>, which is created if missing.
            string sPath = AppendBS(strRefPath) + sPlugin + "\\" + sPluginS;
            bool bReturnVal = false;
            string sPcName = "";
            /// unpacking files
            cCurrRestore.SubStatus = "UnPacking " + sPlugin + " Files...";
            try
            {
                if (!Directory.Exists(sPath))
                {
                    Directory.CreateDirectory(sPath);
                }
                Xceed.Zip.ZipArchive CopyFrom = new ZipArchive(new DiskFile(sFileName));
                DiskFolder CopyToFold = new DiskFolder(sPath);
                // Every entry is extracted with recursion and with existing files overwritten.
                CopyFrom.CopyFilesTo(CopyToFold, true, true, null);
                WriteLog("Deleting(FileName) - " + cCurrRestore.FileName);
                // The file deleted is cCurrRestore.FileName, not the sFileName archive just read.
                File.Delete(cCurrRestore.FileName);
            }
            catch (Exception ex)
            {
                cCurrRestore.SubStatus = "Error in unpacking " + sPlugin + " Files, Error: " + ex.Message;
                return false;
            }
            // Only "System State" and "Active Directory" run a restore; any other plugin name is
            // unpacked and then returns false.
            if (sPlugin == "System State")
            {
                cCurrRestore.SubStatus = "Restoring System State..";
                bReturnVal = RestoreUIControl.Restore(sPath);
                if (bReturnVal == true)
                {
                    cCurrRestore.SubStatus = "System State Restore Completed. Restart the machine for the changes to take effect.";
                    // The completion flag is set only when the System State restore succeeds.
                    bSysStateRestoreCompleted = true;
                    try
                    {
                        // Directory.Delete without the recursive flag removes only an empty
                        // folder, and a failure is ignored.
                        Directory.Delete(sPath);
                    }
                    catch (Exception ex)
                    { }
                }
                else
                {
                    cCurrRestore.SubStatus = "System State Restore Failed. Check the SysStateOutput.log in the installation folder for more information.";
                }
            }
            else if (sPlugin == "Active Directory")
            {
                cCurrRestore.SubStatus = "Restoring Active Directory..";
                sPcName = System.Environment.MachineName;
                // The Active Directory restore is given this machine's name along with the
                // unpacked folder.
                bReturnVal = RestoreUIControl.ADRestore(sPcName, sPath);
                if (bReturnVal == true)
                {
                    cCurrRestore.SubStatus = "Reboot the Computer in Normal Mode for the Active Directory to take effect.";
                    // As for System State, a non-empty folder makes this delete throw; the
                    // exception is swallowed and the folder is left behind.
                    try
                    {
                        Directory.Delete(sPath);
                    }
                    catch (Exception ex)
                    { }
                }
                else
                {
                    cCurrRestore.SubStatus = "Active Directory Restore Failed. Check the ActiveDirOutput.Log in the installation folder for more information.";
                }
            }
            return bReturnVal;
        }
    }
}
