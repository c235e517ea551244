/*
 * Restores one backed-up file: it finds the stored copy, decrypts it into an intermediate file
 * under strRefPath, then decompresses or copies that file into the destination folder, reporting
 * progress through the cRestore status fields. RestoreFile_hold drives the whole path.
 * DecryptFiles_Xceed_Aes and the Xceed archive calls handle zip-based decryption and extraction,
 * while cCryptoSys handles the other encryption methods and the Unzip variants. The method reads
 * and writes shared Manager state, including cCurrRestore, sUnZipFile, the backup folder fields,
 * DPathTemps and the bBlockingDecryption flag, so one call can steer the next, for example once a
 * base file has been recorded.
 */
using System;
using RBSysLibNet82;
using System.Windows.Forms;
using System.IO;
using Xceed.Zip;
using Xceed.FileSystem;
using System.Threading;
using Microsoft.Experimental.IO;

namespace Restore.UIControls
{
    /// <summary>
    /// Restore管理器
    /// </summary>
    public partial class Manager
    {
        #region Restore File

        /// <summary>
        /// Returns true only when a file exists at sUnZipFile at the end. Error paths return false,
        /// usually with a message in cRest.SubStatus. On the archive extraction paths,
        /// strUnZipFileName receives the restored file path and sFullBasePath receives the archive
        /// or entry comment, or whatever cCryptoSys reports. bBase marks a base file, both for
        /// status text and for recording it in cCurrRestore.
        /// </summary>
        private bool RestoreFile_hold(cRestore cRest, string sFileName, string Key, string StoreName, int iEncryptMethod, long lngPatchType, string sPlugin, string sExt, string DestPath, bool bBase, ref string strUnZipFileName, ref string sFullBasePath, string strNewDestPath, bool bLocalFile, bool bCSFile,string sSubFolder)
        {
            // One cCryptoSys instance serves both the legacy decryption calls and the Unzip
            // variants used during decompression.
            cCryptoSys oCryptoSys = new cCryptoSys();

            // zArchive is created fresh for each extraction attempt. zEvents collects progress and
            // item-error callbacks, and its handlers are attached only just before an Xceed
            // extraction.
            ZipArchive zArchive;
            FileSystemEvents zEvents = new FileSystemEvents();

            string sEncryptData;
            string sCompressedData;

            string sCompressed;
            string sDest;
            string sKeyPadChar;
            // bRtn is reused. It first holds the DecryptFile result in the default method branch,
            // then the Unzip result that decides whether the Xceed fallback runs.
            bool bRtn = false;
            int iRtnCode = 0;
            short sEncryptMethod = 0;
            string sTempKey;
            // bDummy is passed by reference twice to the legacy DecryptFile overload and is logged
            // before the call.
            bool bDummy = true;
            string strError = null;
            string strTempSourcePath = null;
            string strUnzipError = null;
            // Pad character: a key ending with it sends decompression down the cCryptoSys Unzip
            // path instead of the direct Xceed path.
            char cKeyPadChar = (char)219;
            
            sDest = DestPath;
            // These shared fields are refreshed from cCurrRestore on every call. The source lookup
            // below therefore uses the current restore job's local and cloud folders, not values
            // taken from cRest.
            sLocalBackupDir = cCurrRestore.LocalPath;
            sCSBackupDir = cCurrRestore.CloudPath;

            WriteLog("CALLING RestoreFile()...");
            // For image restores the status text is left as it is. Other plugins get a decrypting
            // message, with base files labelled separately.
            if (!(cCurrRestore.PlugIn == "Full Image Backup"))
            {
                if (bBase)
                {
                    cRest.SubStatus = "Decrypting Base File...";
                }
                else
                {
                    cRest.SubStatus = "Decrypting File...";
                }
                WriteLog("Decrypting File... " + sFileName, 3);
            }
            WriteLog("sFileName(RF) - " + sFileName + "; cCurrRestore.FileName(RF) - " + cCurrRestore.FileName);
            WriteLog("NewDestPath(RF) - " + strNewDestPath);
            //做好防御，防止源目录不存在
            //做好防御，防止源目录过长
            #region
            try
            {
                // Creates the target folder one level at a time through LongPathDirectory, so
                // over-long paths can be built. Any failure is swallowed, so a folder that cannot
                // be made only shows up once something is written into it.
                if (!LongPathDirectory.Exists(strNewDestPath))
                {
                    string temp = "";
                    // Example: "D:\r\x" splits into "D:", "r" and "x", and the loop probes "D:\",
                    // "D:\r\" and "D:\r\x\" in turn, creating each one that is missing.
                    foreach (string dir in strNewDestPath.Split('\\'))
                    {
                        temp += dir + '\\';
                        if (!LongPathDirectory.Exists(temp))
                        {
                            LongPathDirectory.Create(temp);
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            #endregion

            // The length guard keeps Substring(1, 10) in range, since that call needs at least 11
            // characters. The comparison covers characters two through eleven, skipping the first
            // character.
            if (sFileName.Length > 10)
            {
                WriteLog("PHASE A");
                // sEncryptData is the stored, still-encrypted copy, and sCompressedData is the
                // intermediate file that decryption writes to. Every branch prefers the local
                // backup folder for a local file, then the cloud folder when the shared bCSBackup
                // flag is set, then the Cache folder under strRefPath.
                if (sFileName.Substring(1, 10) == RBS_DB_ONHOST)
                {
                    if (bLocalFile && sLocalBackupDir != "")
                    {
                        sEncryptData = AppendBS(sLocalBackupDir) + Path.Combine(sSubFolder, StoreName);
                    }
                    else if (bCSBackup && sCSBackupDir != "")
                    {
                        sEncryptData = AppendBS(sCSBackupDir) + Path.Combine(sSubFolder, StoreName);
                    }
                    else
                    {
                        // This cache fallback takes its extension from cRest.Ext, while the other
                        // cache fallbacks use the sExt parameter.
                        sEncryptData = AppendBS(strRefPath) + "Cache" + "\\backup!mdb." + cRest.Ext;
                    }
                    // The intermediate file sits directly under strRefPath, named RBS_DB_ONHOST in
                    // the database case and StoreName otherwise. Calls for the same store name
                    // therefore reuse the same intermediate path.
                    sCompressedData = AppendBS(strRefPath) + RBS_DB_ONHOST;
                }
                else
                {
                    if (bLocalFile && sLocalBackupDir != "")
                    {
                        sEncryptData = AppendBS(sLocalBackupDir) + Path.Combine(sSubFolder, StoreName);
                    }
                    else if (bCSBackup && sCSBackupDir != "")
                    {
                        sEncryptData =  AppendBS(sCSBackupDir) + Path.Combine(sSubFolder, StoreName);
                    }
                    else
                    {
                        sEncryptData = AppendBS(strRefPath) + "Cache" + "\\" + StoreName + '.' + sExt;
                    }
                    sCompressedData =  AppendBS(strRefPath) + StoreName;
                }
            }
            else
            {
                WriteLog("PHASE B");
                    // Names of 10 characters or fewer skip the database check and use the same
                    // lookup as a regular file.
                    if (bLocalFile && sLocalBackupDir != "")
                    {
                        sEncryptData =  AppendBS(sLocalBackupDir) + Path.Combine(sSubFolder, StoreName) ;
                    }
                    else if (bCSBackup && sCSBackupDir != "")
                    {
                        sEncryptData = AppendBS(sCSBackupDir) + Path.Combine(sSubFolder, StoreName) ;
                    }
                    else
                    {
                        sEncryptData = AppendBS(strRefPath) + "Cache" + "\\" + StoreName + '.' + sExt;
                    }
                    sCompressedData = AppendBS(strRefPath) + StoreName;
                
            }

            // A missing stored copy ends the restore at once. Apart from destination folders,
            // nothing has been written yet.
            FileInfo oOrigFile = new FileInfo(sEncryptData);
            if (!oOrigFile.Exists)
            {
                WriteLog("Unable to restore " + cCurrRestore.FileName + " due to file error(s).", (int)EnumLog.LOG_ERROR);
                cRest.SubStatus = "Downloaded File doesn't Exist";
                return false;
            }

            WriteLog("PHASE C");
            #region
            // A zero-byte stored file is not decrypted or unzipped. It is copied under its own
            // file name into DestPath, and the final existence check decides the result.
            if (oOrigFile.Length == 0)
            {
                // sUnZipFile is the shared field that the final check reads, so it must point at
                // this copy.
                sCompressed = AppendBS(sDest) + FileNameOnly(sFileName);
                sUnZipFile = sCompressed;
                try
                {
                    // An existing file at the destination is overwritten.
                    oOrigFile.CopyTo(sCompressed, true);
                }
                catch (Exception)
                {
                }
                if (File.Exists(sCompressed))
                {
                    // The stored copy is removed only when both bLocalFile and the bCSBackup field
                    // are set. The same condition guards every cleanup delete in this method.
                    if (bLocalFile && bCSBackup)
                    {
                        File.Delete(sEncryptData);
                    }
                }
                else
                {
                    WriteLog("*** Unable to copy zero-size file, FILE: " + sEncryptData, (int)EnumLog.LOG_ERROR);
                    cRest.SubStatus = "Unable to copy zero-size file";
                }
            }
            else
            {
                WriteLog("PHASE D");
                WriteLog("EncryptMethod - " + iEncryptMethod);
                // The new AES method is remapped before the switch, so such files are handled by
                // whichever case matches the CompZipAndCrypto value.
                if (iEncryptMethod == (short)EnumEncryptMethod.ENUM_AES256_NEW)
                {
                    //改为CompZipAndCrypto
                    iEncryptMethod = (short)EnumEncryptMethod.ENUM_COMPZIPANDCRYPTO;
                }
                WriteLog("EncryptMethod - " + iEncryptMethod);
                // Each branch either returns false on a reported failure or falls through.
                // Exceptions are logged (except for image restores), and the File.Exists check
                // after the switch then decides whether an intermediate file was produced.
                switch (iEncryptMethod)
                {
                    // bBlockingDecryption is shared across calls. A caller polls every 100 ms
                    // until the flag is clear, then sets it around its DecryptFile call. The flag
                    // is cleared both after the call and in the catch, so a thrown error does not
                    // leave later calls waiting.
                    case 0:
                        //Version 10 throttle to prevent multiple simultaenous decryptions
                        while (bBlockingDecryption)
                        {
                            WriteLog("Delay 0.1");
                            Thread.Sleep(100);
                        }
                        bBlockingDecryption = true;
                        try
                        {
                            // DecryptFile returns a code and fills strError by reference. The
                            // throttle flag is cleared right after the call, before the code is
                            // examined.
                            iRtnCode = oCryptoSys.DecryptFile(sEncryptData, sCompressedData, Key, ref strError);
                            bBlockingDecryption = false;
                            // A return code of zero means success. The length of the stored copy
                            // is then credited to the base or regular extract counter.
                            if (iRtnCode == 0)
                            {
                                if (bLocalFile && bCSBackup)
                                {
                                    // After a successful decryption, only stored copies whose path
                                    // contains ".zqx" are deleted. FileInfo.ToString returns the
                                    // path the object was built from.
                                    if ((oOrigFile.Exists) && (oOrigFile.ToString().Contains(".zqx")))
                                    {
                                        oOrigFile.Delete();
                                    }
                                }
                                if (bBase)
                                {
                                    cRest.bExtractCompleted = oOrigFile.Length;
                                    cRest.SubStatus = "Base File Decryption Completed.";
                                }
                                else
                                {
                                    cRest.ExtractCompleted = oOrigFile.Length;
                                    cRest.SubStatus = "Decryption Completed.";
                                }
                            }
                            else
                            {
                                WriteLog("*** Decryption of " + sEncryptData + " failed - Error Code: " + iRtnCode + " Error: " + strError, (int)EnumLog.LOG_ERROR);
                                if (bBase)
                                {
                                    cRest.SubStatus = "Error in Decrypting Base File.";
                                }
                                else
                                {
                                    cRest.SubStatus = "Error in Decrypting File.";
                                }
                                return false;
                            }
                        }
                        catch (Exception ex)
                        {
                            // The catch does not return, so the restore continues to the existence
                            // check on sCompressedData.
                            bBlockingDecryption = false;
                            if (!(cCurrRestore.PlugIn == "Full Image Backup"))
                            {
                                WriteLog("Error in Decrypting file, File:" + cCurrRestore.FileName + " Error=" + ex.Message, (int)EnumLog.LOG_ERROR);
                            }
                        }
                        break;
                    // Unencrypted files are copied straight to the intermediate path, over any
                    // leftover intermediate file.
                    case (short)EnumEncryptMethod.ENUM_NOTENCRYPTED:
                        try
                        {
                            oOrigFile.CopyTo(sCompressedData, true);
                        }
                        catch (Exception ex)
                        {
                            if (!(cCurrRestore.PlugIn == "Full Image Backup"))
                            {
                                WriteLog("Error in decrypting file, File:" + cCurrRestore.FileName + " Error=" + ex.Message, (int)EnumLog.LOG_ERROR);
                            }
                        }
                        // Progress is credited even if the copy threw. The later File.Exists check
                        // still fails the restore when nothing was copied.
                        cRest.ExtractCompleted = oOrigFile.Length;
                        break;
                    case (short)EnumEncryptMethod.ENUM_AES256_NEW:
                        try
                        {
                            WriteLog("[AES 256-New]Encryption Key: (hidden)", 0);
                            WriteLog("[AES 256-New]EncryptFN: " + sEncryptData, 0);
                            WriteLog("[AES 256-New]CompressedFN: " + sCompressedData, 0);
                            // DecryptFiles_Xceed_Aes extracts into the folder that holds
                            // sCompressedData. The intermediate file therefore appears only if the
                            // archive entry carries that same name.
                            iRtnCode = DecryptFiles_Xceed_Aes(sEncryptData, sCompressedData, Key);
                            WriteLog("[AES 256-New]rtnDecrypt: " + iRtnCode, 0);
                            // Success here means extraction finished without throwing. Whether it
                            // actually produced sCompressedData is checked only after the switch.
                            if (iRtnCode == 0)
                            {
                                if (bLocalFile && bCSBackup)
                                {
                                    if ((oOrigFile.Exists) && (oOrigFile.ToString().Contains(".zqx")))
                                    {
                                        File.Delete(sEncryptData);
                                    }
                                }
                                
                                if (bBase)
                                {
                                    cRest.bExtractCompleted = oOrigFile.Length;
                                    cRest.SubStatus = "Base File Decryption Completed.";
                                }
                                else
                                {
                                    cRest.ExtractCompleted = oOrigFile.Length;
                                    cRest.SubStatus = "Decryption Completed.";
                                }
                            }
                            else
                            {
                                WriteLog("*** Decryption of " + sEncryptData + " failed - Error Code: " + iRtnCode + " Error: " + strError, (int)EnumLog.LOG_ERROR);
                                if (bBase)
                                {
                                    cRest.SubStatus = "Error in Decrypting Base File.";
                                }
                                else
                                {
                                    cRest.SubStatus = "Error in Decrypting File.";
                                }

                                return false;
                            }
                        }
                        catch (Exception ex)
                        {
                            // The exception is logged, and the existence check after the switch
                            // decides the outcome.
                            bBlockingDecryption = false;
                            if (!(cCurrRestore.PlugIn == "Full Image Backup"))
                            {
                                WriteLog("Error in Decrypting file, File:" + cCurrRestore.FileName + " Error=" + ex.Message, (int)EnumLog.LOG_ERROR);
                            }
                        }
                        break;
                    default:
                        WriteLog("Decrypt - Default");
                        // The legacy overload receives the method code lowered by two, and the key
                        // as converted by StringToHex, with every argument passed by reference.
                        // Example: a method value of 5 reaches DecryptFile as 4.
                        sEncryptMethod = System.Convert.ToInt16(iEncryptMethod - 2); //改为CompZipAndCrypto
                        sTempKey = oCryptoSys.StringToHex(ref Key);
                        try
                        {
                            WriteLog("*** Invoke DecryptFile: sEncryptMethod=" + sEncryptMethod);
                            WriteLog("*** Invoke DecryptFile: EncryptFN=" + sEncryptData);
                            WriteLog("*** Invoke DecryptFile: CompressedFN=" + sCompressedData);
                            WriteLog("*** Invoke DecryptFile: bDummy=" + bDummy);
                            WriteLog("*** Invoke DecryptFile: strTempKey=(hidden)");
                            WriteLog("*** Invoke DecryptFile: bDummy=" + bDummy);
                            bRtn = oCryptoSys.DecryptFile(ref sEncryptMethod, ref sEncryptData, ref sCompressedData, ref bDummy, ref sTempKey, ref bDummy);
                            WriteLog("*** DecryptFile: rtn=" + bRtn);
                            if (!bRtn)
                            {
                                if (bLocalFile && bCSBackup)
                                {
                                    if ((oOrigFile.Exists) && (oOrigFile.ToString().Contains(".zqx")))
                                    {
                                        oOrigFile.Delete();
                                    }
                                }
                                // On this path sUnZipFile is preset to the destination name built
                                // from cRest.FileName. The unzip steps below may overwrite it.
                                sUnZipFile = Path.Combine(sDest,FileNameOnly(cRest.FileName));
                                if (bBase)
                                {
                                    cRest.bExtractCompleted = oOrigFile.Length;
                                    cRest.SubStatus = "Base File Decryption Completed.";
                                }
                                else
                                {
                                    cRest.ExtractCompleted = oOrigFile.Length;
                                    cRest.SubStatus = "Decryption Completed.";
                                }

                            }
                            else
                            {
                                WriteLog("*** Decryption of " + sEncryptData + " failed - Error Code: " + bRtn, (int)EnumLog.LOG_ERROR);
                                if (bBase)
                                {
                                    cRest.SubStatus = "Error in Decrypting Base File.";
                                }
                                else
                                {
                                    cRest.SubStatus = "Error in Decrypting File.";
                                }
                                return false;
                            }
                        }
                        catch (Exception ex)
                        {
                            if (!(cCurrRestore.PlugIn == "Full Image Backup"))
                            {
                                WriteLog("Error in Decrypting file, File:" + cCurrRestore.FileName + " Error= " + ex.Message, (int)EnumLog.LOG_ERROR);
                            }
                        }
                        break;
                }


                // Decryption must leave the intermediate file behind, otherwise there is nothing
                // to decompress. For image restores the status and log are skipped, but false is
                // still returned.
                if (!File.Exists(sCompressedData))
                {
                    if (!(cCurrRestore.PlugIn == "Full Image Backup"))
                    {
                        cRest.SubStatus = "Error in Decrypting File.";
                        WriteLog("Error in Decrypting file, Decrypted File doesn't Exist", (int)EnumLog.LOG_ERROR);
                    }
                    return false;
                }

                // Show status

                if (lngPatchType == (long)EnumPatchType.ENUMBASEFILE)
                {
                    cRest.SubStatus = "Decompressing Base file...";
                }
                else
                {
                    cRest.SubStatus = "Decompressing file...";
                }

                WriteLog("Decompressing file... - " + cRest.FileName, 3);

                sKeyPadChar = cKeyPadChar.ToString();
                // Three conditions route to the cCryptoSys Unzip path with its Xceed fallbacks:
                // the key ends with the pad character, HasUnicodeChar returns true for the key, or
                // OrigSize exceeds 4294967296. Example: an OrigSize of 5000000000 takes that path
                // even with a plain key. Any other file goes straight to the Xceed extraction or
                // plain copy further down.
                WriteLog("Dcmp-1-" + sKeyPadChar);
                //try decompress
                if (Key.EndsWith(sKeyPadChar) || HasUnicodeChar(Key) || cRest.OrigSize > 4294967296d)
                {
                    WriteLog("Dcmp-2");
                    
                    try
                    {
                        // This path builds the destination from strNewDestPath, while both Xceed
                        // fallbacks below use DestPath.
                        sDest = DestFileName(lngPatchType, sPlugin, cRest.File, strNewDestPath, bBase, cCurrRestore.DependentFolder);
                        WriteLog("Dcmp-3");
                        // Restores with a plugin, and patch types above ENUMBASEFILE, take this
                        // branch. Without a plugin, base files go to the else branch.
                        if ((sPlugin != null && sPlugin != "") || cRest.PatchType > (long)EnumPatchType.ENUMBASEFILE)
                        {
                            WriteLog("Dcmp-4");
                            if (DisAES256 == "False")
                            {
                                if (cCurrRestore.EncryptMethod == (int)EnumEncryptMethod.ENUM_COMPZIPANDCRYPTO)
                                {
                                    WriteLog("Dcmp-4.1");
                                    // For CompZipAndCrypto with no base recorded yet, Unzip is
                                    // used only when a patch exists, and the restored name then
                                    // comes from the path Unzip reports. In every other case
                                    // Unzip_Nopath is used and the name comes from cRest.FileName.
                                    if (!cCurrRestore.bBaseExists)
                                    {
                                        WriteLog("Dcmp-4.2");
                                        if (!cCurrRestore.bPatchExists)
                                        {
                                            bRtn = oCryptoSys.Unzip_Nopath(sCompressedData, sDest, Key, ref strTempSourcePath, ref sFullBasePath, ref strUnzipError);
                                            sUnZipFile = Path.Combine(sDest, FileNameOnly(cRest.FileName));
                                        }
                                        else
                                        {
                                            WriteLog("Dcmp-4.3");
                                            bRtn = oCryptoSys.Unzip(sCompressedData, sDest, Key, ref strTempSourcePath, ref sFullBasePath, ref strUnzipError);
                                            // strTempSourcePath holds the path that Unzip reports,
                                            // joined to sDest to name the restored file.
                                            sUnZipFile = Path.Combine(sDest, strTempSourcePath);
                                        }
                                    }
                                    else
                                    {
                                        WriteLog("Dcmp-4.4");
                                        //如果base和patch都存在并无加密，则unzip_nopath
                                        bRtn = oCryptoSys.Unzip_Nopath(sCompressedData, sDest, Key, ref strTempSourcePath, ref sFullBasePath, ref strUnzipError);
                                        sUnZipFile = Path.Combine(sDest, FileNameOnly(cRest.FileName));
                                    }
                                }
                                else
                                {
                                    WriteLog("Dcmp-4.5");
                                    bRtn = oCryptoSys.Unzip_Nopath(sCompressedData, sDest, Key, ref strTempSourcePath, ref sFullBasePath, ref strUnzipError);
                                    sUnZipFile = Path.Combine(sDest, FileNameOnly(cRest.FileName));
                                }
                            }
                            else
                            {
                                WriteLog("Dcmp-4.6");
                                bRtn = oCryptoSys.Unzip_Nopath(sCompressedData, sDest, Key, ref strTempSourcePath, ref sFullBasePath, ref strUnzipError);
                                sUnZipFile = Path.Combine(sDest, FileNameOnly(cRest.FileName));
                            }
                            // The caller's strUnZipFileName receives the name chosen above,
                            // whether or not Unzip succeeded; a false result still triggers the
                            // fallback below.
                            strUnZipFileName = sUnZipFile;
                            WriteLog("Dcmp-5-" + strUnZipFileName);
                        }
                        else
                        {
                            WriteLog("Dcmp-6");
                            //Version 10 use Unzip_Nopath so restore creates a full path
                            WriteLog("DestPath 4.1 - " + sDest);
                            WriteLog("UnZipFile 4.1 - " + sUnZipFile);
                            WriteLog("TempUnzipFile 4.1 - " + strTempSourcePath);
                            // strTempSourcePath receives the entry path the archive reports. The
                            // steps below turn it into the actual restored file name.
                            bRtn = oCryptoSys.Unzip_Nopath(sCompressedData, sDest, Key, ref strTempSourcePath, ref sFullBasePath, ref strUnzipError);
                            //Special case of VssTemp
                            if (strTempSourcePath.Contains("VssTemp") && strTempSourcePath.Contains("/"))
                            {
                                // For VssTemp paths only the part after the last '/' is used, and
                                // the file is then renamed to the name part of sFileName. Example:
                                // "VssTemp/a/db.mdf" gives sDest\db.mdf, which is then moved. A
                                // failed move keeps the first name.
                                sUnZipFile = Path.Combine(sDest, strTempSourcePath.Substring(strTempSourcePath.LastIndexOf('/') + 1));
                                if (File.Exists(sUnZipFile))
                                {
                                    try
                                    {
                                        string sNewName = Path.Combine(sDest, FileNameOnly(sFileName));
                                        WriteLog("sNewName - " + sNewName);
                                        File.Move(sUnZipFile, sNewName);
                                        sUnZipFile = sNewName;
                                    }
                                    catch { }
                                }
                            }
                            else
                            {
                                // Otherwise the name part of the reported entry becomes the
                                // restored name. An empty report leaves sUnZipFile as it was.
                                if(!string.IsNullOrEmpty(strTempSourcePath))
                                    sUnZipFile = Path.Combine(sDest, FileNameOnly(strTempSourcePath));
                            }

                            WriteLog("DestPath 4.2 - " + sDest);
                            WriteLog("UnZipFile 4.2 - " + sUnZipFile);
                            WriteLog("TempUnzipFile 4.2 - " + strTempSourcePath);
                            //Version 10 special case when the API flattens the file and owner folder name in the zip
                            //bin\Debug is the only known case
                            try
                            {
                                // strReportedPath keeps the raw entry path, while
                                // strTempSourcePath is forced to the name part of cRest.FileName,
                                // which also names sUnZipFile when the two differ. Example: a
                                // report of "bin/Debug/app.exe" for a cRest.FileName ending in
                                // "app.exe" gives sDest\app.exe.
                                string strReportedPath = strTempSourcePath;
                                if (string.IsNullOrEmpty(strTempSourcePath))
                                {
                                    strTempSourcePath = FileNameOnly(cRest.FileName);
                                }
                                else if (strTempSourcePath != FileNameOnly(cRest.FileName))
                                {
                                    strTempSourcePath = FileNameOnly(cRest.FileName);
                                    sUnZipFile = Path.Combine(sDest, strTempSourcePath);
                                }

                                // When the reported path differs from its FileNameOnly form and a
                                // file exists at sDest plus that path, any file already at
                                // sUnZipFile is deleted and the nested file is moved to
                                // sUnZipFile. DeleteDirectory is then called on sDest. Errors are
                                // swallowed and leave the current names in place.
                                if (File.Exists(Path.Combine(sDest, strReportedPath)) && strReportedPath!=FileNameOnly(strReportedPath))
                                {
                                    WriteLog("Special Case...");
                                    if(File.Exists(sUnZipFile))
                                    {
                                        WriteLog("Step A");
                                        File.Delete(sUnZipFile);
                                    }
                                    File.Move(Path.Combine(sDest, strReportedPath), sUnZipFile);
                                    WriteLog("Step B");
                                    DeleteDirectory(sDest);
                                }
                            }
                            catch (Exception)
                            {
                            }
                            // The caller sees the name chosen here even when Unzip failed; a false
                            // bRtn still triggers the fallback below.
                            strUnZipFileName = sUnZipFile;

                            // A successful Unzip of a base-type patch, while no base is recorded,
                            // upgrades bBase. The success block then records this file as
                            // cCurrRestore.BasePatchName.
                            if (DisAES256 == "False" && cCurrRestore.EncryptMethod == (int)EnumEncryptMethod.ENUM_COMPZIPANDCRYPTO)
                            {
                                if (bRtn && !cCurrRestore.bBaseExists && lngPatchType == (long)EnumPatchType.ENUMBASEFILE && !bBase)
                                {
                                    bBase = true;
                                }
                            }
                        }
                        // A false Unzip result falls back to direct Xceed extraction into the
                        // folder DestFileName builds from DestPath. Errors there are swallowed,
                        // and the final existence check decides the outcome.
                        if (!bRtn)
                        {
                            WriteLog("Dcmp-7");
                            sDest = DestFileName(lngPatchType, sPlugin, cRest.File, DestPath, bBase, cCurrRestore.DependentFolder);
                            zEvents.ByteProgression += new ByteProgressionEventHandler(zEvents_ByteProgression);
                            zEvents.ItemProgression += new ItemProgressionEventHandler(zEvents_ItemProgression);
                            zEvents.ItemException += new ItemExceptionEventHandler(zEvents_ItemException);
                            object oDummy = bBase;
                            try
                            {
                                // DefaultDecryptionPassword applies the key to encrypted entries.
                                // The archive comment is read first as sFullBasePath and is then
                                // replaced by each entry's comment.
                                zArchive = new Xceed.Zip.ZipArchive(new Xceed.FileSystem.DiskFile(sCompressedData));
                                zArchive.DefaultDecryptionPassword = Key;
                                Xceed.FileSystem.AbstractFolder zDest = new Xceed.FileSystem.DiskFolder(sDest);
                                sFullBasePath = zArchive.Comment;
                                // Any old file at the target is removed first, and a failed delete
                                // is ignored.
                                Xceed.FileSystem.DiskFile zstrSource = new Xceed.FileSystem.DiskFile(AppendBS(sDest) + FileNameOnly(sFileName));
                                try
                                {
                                    if (((Xceed.FileSystem.FileSystemItem)zstrSource).Exists)
                                    {
                                        ((Xceed.FileSystem.FileSystemItem)zstrSource).Delete();
                                    }
                                }
                                catch { }

                                // GetFiles(true) enumerates the archive's entries, and every entry
                                // is written to the same target file named after sFileName, which
                                // is also what sUnZipFile and strUnZipFileName point to.
                                foreach (Xceed.FileSystem.AbstractFile zSourceFile in zArchive.GetFiles(true))
                                {
                                    ZippedFile zItem = (ZippedFile)zSourceFile;
                                    zSourceFile.CopyTo(zEvents, oDummy, zstrSource, true);
                                    sUnZipFile = AppendBS(sDest) + FileNameOnly(sFileName);
                                    strUnZipFileName = sUnZipFile;
                                    sFullBasePath = zItem.Comment;
                                }
                                bRtn = true;
                            }
                            catch (Exception)
                            {
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        WriteLog("Dcmp-8");
                        // Any exception in the Unzip path lands here and repeats the direct Xceed
                        // extraction. The restore stops only if that also fails, with
                        // strUnzipError and the first exception's message in the status.
                        sDest = DestFileName(lngPatchType, sPlugin, cRest.File, DestPath, bBase, cCurrRestore.DependentFolder);
                        zEvents.ByteProgression += new ByteProgressionEventHandler(zEvents_ByteProgression);
                        zEvents.ItemProgression += new ItemProgressionEventHandler(zEvents_ItemProgression);
                        zEvents.ItemException += new ItemExceptionEventHandler(zEvents_ItemException);
                        object oDummy = bBase;
                        try
                        {
                            zArchive = new Xceed.Zip.ZipArchive(new Xceed.FileSystem.DiskFile(sCompressedData));
                            zArchive.DefaultDecryptionPassword = Key;
                            Xceed.FileSystem.AbstractFolder zDest = new Xceed.FileSystem.DiskFolder(sDest);
                            sFullBasePath = zArchive.Comment;
                            Xceed.FileSystem.DiskFile zstrSource = new Xceed.FileSystem.DiskFile(AppendBS(sDest) + FileNameOnly(sFileName));
                            try
                            {
                                if (((Xceed.FileSystem.FileSystemItem)zstrSource).Exists)
                                {
                                    ((Xceed.FileSystem.FileSystemItem)zstrSource).Delete();
                                }
                            }
                            catch { }
                            foreach (Xceed.FileSystem.AbstractFile zSourceFile in zArchive.GetFiles(true))
                            {
                                ZippedFile zItem = (ZippedFile)zSourceFile;
                                zSourceFile.CopyTo(zEvents, oDummy, zstrSource, true);
                                sUnZipFile = AppendBS(sDest) + FileNameOnly(sFileName);
                                strUnZipFileName = sUnZipFile;
                                sFullBasePath = zItem.Comment;
                            }
                            bRtn = true;
                        }
                        catch (Exception)
                        {
                            // Setting bRtn to false here is what routes a failed retry to the
                            // error return below.
                            bRtn = false;
                        }
                        if (!bRtn)
                        {
                            cRest.SubStatus = "Error in decompressing file, Error: " + strUnzipError + ": " + ex.Message;
                            WriteLog("Error in decompressing file,  Filename: " + cCurrRestore.FileName + " ErrorMessage: " + strUnzipError + ": " + ex.Message, (int)EnumLog.LOG_ERROR);
                            return false;
                        }
                    }
                }
                else
                {
                    WriteLog("Dcmp-9");
                    // The default path: the destination comes from DestPath, and the intermediate
                    // file is either copied as is or extracted with Xceed.
                    sDest = DestFileName(lngPatchType, sPlugin, cRest.File, DestPath, bBase, cCurrRestore.DependentFolder);
                    zEvents.ByteProgression += new ByteProgressionEventHandler(zEvents_ByteProgression);
                    zEvents.ItemProgression += new ItemProgressionEventHandler(zEvents_ItemProgression);
                    zEvents.ItemException += new ItemExceptionEventHandler(zEvents_ItemException);
                    object oDummy = bBase;
                    try
                    {
                        // Unencrypted files skip the archive step. ChecktFileNameExists returns a
                        // name that is joined to sDest again, and File.Copy is told not to
                        // overwrite.
                        if (iEncryptMethod == (int)EnumEncryptMethod.ENUM_NOTENCRYPTED)
                        {//not encrypt not compress
                            string sNewFileName = AppendBS(sDest) + FileNameOnly(sFileName);
                            sNewFileName = ChecktFileNameExists(sNewFileName);
                            sNewFileName = AppendBS(sDest) + sNewFileName;
                            WriteLog("NE&NC filename - " + sNewFileName, (int)EnumLog.LOG_VERBOSE);
                            File.Copy(sCompressedData, sNewFileName, false);//文件不存在时，覆盖设想为无效参数，所以置false
                            sUnZipFile = sNewFileName;
                        }
                        else
                        {
                            zArchive = new Xceed.Zip.ZipArchive(new Xceed.FileSystem.DiskFile(sCompressedData));
                            zArchive.DefaultDecryptionPassword = Key;
                            Xceed.FileSystem.AbstractFolder zDest = new Xceed.FileSystem.DiskFolder(sDest);
                            sFullBasePath = zArchive.Comment;
                            Xceed.FileSystem.DiskFile zstrSource = new Xceed.FileSystem.DiskFile(AppendBS(sDest) + FileNameOnly(sFileName));
                            try
                            {
                                if (((Xceed.FileSystem.FileSystemItem)zstrSource).Exists)
                                {
                                    ((Xceed.FileSystem.FileSystemItem)zstrSource).Delete();
                                }
                            }
                            catch { }
                            // As in the fallbacks, every entry goes to the one target named after
                            // sFileName, and the last entry's comment ends up in sFullBasePath.
                            foreach (Xceed.FileSystem.AbstractFile zSourceFile in zArchive.GetFiles(true))
                            {
                                ZippedFile zItem = (ZippedFile)zSourceFile;
                                zSourceFile.CopyTo(zEvents, oDummy, zstrSource, true);
                                sUnZipFile = AppendBS(sDest) + FileNameOnly(sFileName);
                                strUnZipFileName = sUnZipFile;
                                sFullBasePath = zItem.Comment;
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // Any failure of the copy or extraction ends the restore here, with the
                        // exception text in the status.
                        cRest.SubStatus = "Error in decompressing file, Error: " + ex.Message;
                        WriteLog("Error in decompressing file,  File: " + cCurrRestore.FileName + " Error: " + ex.Message, (int)EnumLog.LOG_ERROR);
                        return false;
                    }
                }
            }
            #endregion

            WriteLog("Dcmp-10-" + sUnZipFile);
            // Success is judged only by whether sUnZipFile names an existing file. On success the
            // intermediate file is deleted under the same local-and-cloud condition used for the
            // stored copy.
            if (File.Exists(sUnZipFile))
            {
                WriteLog("PHASE E");
                if (File.Exists(sCompressedData))
                {
                    if (bLocalFile && bCSBackup)
                    {
                        File.Delete(sCompressedData);
                    }
                }
                // Show status
                if (bBase)
                {
                    cRest.SubStatus = "Base File Decompression Completed.";
                    // For CompZipAndCrypto jobs a restored base file is remembered in
                    // cCurrRestore. Later calls read bBaseExists to choose between Unzip and
                    // Unzip_Nopath.
                    if (DisAES256 == "False" && cCurrRestore.EncryptMethod == (int)EnumEncryptMethod.ENUM_COMPZIPANDCRYPTO)
                    {
                        cCurrRestore.BasePatchName = sUnZipFile;
                        cCurrRestore.bBaseExists = true;
                    }
                }
                else
                {
                    cRest.SubStatus = "Decompression Completed.";
                }

                WriteLog("File Successfully Decompressed, " + sUnZipFile, (int)EnumLog.LOG_VERBOSE);
                // DPathTemps records the destination folder of the last successful restore.
                DPathTemps = DestPath;
                return true;
            }
            else
            {
                // Reached whenever no file exists at sUnZipFile, including when a path left it at
                // an earlier value. The intermediate file is kept.
                WriteLog("PHASE F");
                if (bBase)
                {
                    cRest.SubStatus = "Error in Decompressing Base File.";
                }
                else
                {
                    cRest.SubStatus = "Error in Decompressing File.";
                }
                WriteLog("Error in Decompressing file - " + sUnZipFile, (int)EnumLog.LOG_ERROR);
                return false;
            }
        }
        #endregion

        /// <summary>
        /// Extracts the archive at sEncryptFName into a folder at sCompressFName itself. Returns 0
        /// on success, and 1 when the file is missing or extraction throws.
        /// </summary>
        private int DecryptFiles_Xceed_Aes_OLD(string sEncryptFName, string sCompressFName, string sKey)
        {
            ZipArchive resultZipArchive;
            ZipEvents zipEvents = new ZipEvents();
            try
            {
                AbstractFile originalZipFile = new DiskFile(sEncryptFName);
                // A missing archive returns 1 before any destination folder object is made.
                if (!originalZipFile.Exists)
                {
                    return 1;
                }
                AbstractFolder destinationFolder = new DiskFolder(sCompressFName);
                resultZipArchive = new ZipArchive(originalZipFile);
                resultZipArchive.DefaultDecryptionPassword = sKey;
                resultZipArchive.CopyFilesTo(zipEvents, resultZipArchive, destinationFolder, true, true);
            }
            catch (Exception)
            {
                return 1;
            }
            return 0;
        }
        /// <summary>
        /// Same return contract as DecryptFiles_Xceed_Aes_OLD, 0 for success and 1 for failure.
        /// This version extracts into the folder that contains sCompressFName and logs each step.
        /// </summary>
        private int DecryptFiles_Xceed_Aes(string sEncryptFName, string sCompressFName, string sKey)
        {
            ZipArchive resultZipArchive;
            ZipEvents zipEvents = new ZipEvents();
            try
            {
                WriteLog("DecryptFiles_Xceed_Aes() sEncryptFName: " + sEncryptFName, (int)EnumLog.LOG_VERBOSE);
                WriteLog("DecryptFiles_Xceed_Aes() sCompressFName: " + sCompressFName, (int)EnumLog.LOG_VERBOSE);
                AbstractFile originalZipFile = new DiskFile(sEncryptFName);
                if (!originalZipFile.Exists)
                {
                    WriteLog("DecryptFiles_Xceed_Aes() ZipFile Not Exists FileName: " + sEncryptFName, (int)EnumLog.LOG_ERROR);
                    return 1;
                }
                // Path.GetDirectoryName turns the intermediate file path into its folder. Example:
                // "C:\Ref\Store" becomes "C:\Ref", so an entry named Store lands exactly at the
                // path the caller later checks.
                sCompressFName = Path.GetDirectoryName(sCompressFName);
                WriteLog("DecryptFiles_Xceed_Aes() destinationFolder: " + sCompressFName, (int)EnumLog.LOG_VERBOSE);
                AbstractFolder destinationFolder = new DiskFolder(sCompressFName);
                resultZipArchive = new Xceed.Zip.ZipArchive(originalZipFile);
                resultZipArchive.DefaultDecryptionPassword = sKey;
                resultZipArchive.CopyFilesTo(zipEvents, resultZipArchive, destinationFolder, true, true);
                WriteLog("DecryptFiles_Xceed_Aes() Result: Successful", (int)EnumLog.LOG_VERBOSE);
            }
            catch (Exception ex)
            {
                WriteLog("Excp(DecryptFiles_Xceed_Aes()) Ex: " + ex.Message, (int)EnumLog.LOG_ERROR);
                // Any exception, including a wrong key or an unwritable folder, is logged and
                // reported as code 1.
                return 1;
            }
            return 0;
        }
        /// <summary>
        /// Copies the stored file to sCompressFName unchanged, overwriting any existing file,
        /// without using sKey. Returns 0 on success, or 1 after logging any exception.
        /// </summary>
        private int OnlyCompression(string sEncryptFName, string sCompressFName, string sKey)
        {
            try
            {
                File.Copy(sEncryptFName, sCompressFName, true);
            }
            catch(Exception ex)
            {
                WriteLog("Excp(OnlyCompression()) Ex: " + ex.Message, (int)EnumLog.LOG_ERROR);
                return 1;
            }
            return 0;
        }
    }
    
}
