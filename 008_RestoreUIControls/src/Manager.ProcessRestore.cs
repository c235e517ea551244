/*
 * Restores one queued backup item, held in the shared field cCurrRestore, to disk and records the
 * outcome in the restore list cRestList. ProcessRestore first picks a destination folder: the
 * item's original location, or the chosen folder _sDestpath. It then gets the data, reusing a base
 * or patch already on disk or else extracting it from the store with RestoreFile. Patch items and
 * items with a dependent file also need a base, which may mean waiting on a queued base download;
 * the file is then rebuilt with ApplyPatch, or base and patch are collected for a plugin. Plugin
 * items go to their plugin routine and plain files are checked for on disk. The result sets
 * cCurrRestore.Status, updates the restored or not-restored totals, removes cached store files and
 * clears ExtractinProgress, which every ending path resets, including the Exchange early returns
 * and the error handler.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Restore.UIControls;
using System.IO;
using System.ServiceProcess;
using Microsoft.Experimental.IO;
using System.Collections;

namespace Restore.UIControls
{
    public partial class Manager
    {
        #region ProcessRestoreData

        /// <summary>
        /// Runs the whole restore for cCurrRestore and returns nothing; results show only through
        /// cCurrRestore fields and cRestList totals. It can block its calling thread while a queued
        /// base download is pending, sleeping one second per poll, and it also pauses one second
        /// before a base retry.
        /// </summary>
        public void ProcessRestore(object obj)
        {
            string strDestpath = "";
            string strNewDest = "";
            string strPatchName = null;
            string strBasePatchName = null;
            // True once the needed base or patch is found already on disk, so extraction from the
            // store is skipped and extracted starts out true.
            bool bRes = false;
            bool extracted;
            bool PatchApplied = false;
            string sFileOnly = "";
            string strSetupFileName = "";
            string strSetupStoreName = "";
            bool fileSucceed = false;
            // Set when an earlier step has already decided the outcome; it keeps the plain-file
            // existence checks near the end from running and overriding fileSucceed.
            bool fullProcess = false;
            // Files for a plugin restore: plain path strings for SQL Server, PluginItem objects
            // for the VSS plugins. If it is still empty when a VSS restore starts, a single Full
            // item for the restored file is added.
            ArrayList VSSIncremental = new ArrayList();
            // Passed with the single Full item built for a VSS restore; only Active Directory(VSS)
            // sets it to false.
            bool VSSCopyOnly = true;
            double origSize = 0.0;
            // Stays false in this method, so the restore exceptions guarded by it are always
            // logged.
            bool isLongPathFilePresent = false;
            string strLongPathDestPath = null;

            try
            {
                strDestpath = "";
                strLongPathDestPath = "";
                WriteLog("CALLING ProcessRestore()...");
                WriteLog("(PR) : cCurrRestore.FileName - " + cCurrRestore.FileName + "; cCurrRestore.File - " + cCurrRestore.File);
                WriteLog("Extracting File - " + cCurrRestore.FileName, 2);
                try
                {
                    // An LPathID of zero uses File and FileName as they are; any other value marks
                    // a long-path item, whose File and FileName are swapped before the destination
                    // is worked out.
                    if (cCurrRestore.LPathID == 0)
                    {
                        if (_sDestpath == null || _sDestpath == "")
                        {
                            // No chosen destination: the file goes back beside the original, into
                            // FilePath of FileName. The long-path root is the first three
                            // characters of File, so C:\Data\a.txt gives C:\. A File shorter than
                            // three characters throws, and the handler below logs it.
                            strDestpath = FilePath(cCurrRestore.FileName);
                            strLongPathDestPath = cCurrRestore.File.Substring(0, 3);
                            WriteLog("(1.1) strDestPath - " + strDestpath + "; strNewDest - " + strLongPathDestPath);
                        }
                        else
                        {
                            // Drops the drive root (first three characters) and rebuilds the rest
                            // under _sDestpath. C:\Data\a.txt gives sVal Data\a.txt, which
                            // contains a backslash, so FilePath of it is joined to _sDestpath;
                            // C:\a.txt gives a.txt, which has none, so the file goes straight into
                            // _sDestpath.
                            string sVal = cCurrRestore.FileName.Substring(3, cCurrRestore.FileName.Length - 3);
                            if (sVal.IndexOf("\\") >= 0)
                            {
                                strDestpath = System.IO.Path.Combine(_sDestpath, FilePath(sVal));
                            }
                            else
                            {
                                strDestpath = _sDestpath;
                            }
                            strLongPathDestPath = _sDestpath;
                            WriteLog("(1.2) sVal - " + sVal + "; strDestPath - " + strDestpath + "; strNewDest - " + strLongPathDestPath);
                        }
                    }
                    else
                    {                        
                        // The swap is written back to cCurrRestore, so File and FileName stay
                        // exchanged for the rest of this method and afterwards. The later
                        // long-path checks, the Exchange queueing and DestFileName all read the
                        // swapped values.
                        string sFileName = cCurrRestore.File;
                        cCurrRestore.File = cCurrRestore.FileName;
                        cCurrRestore.FileName = sFileName;
                        if (_sDestpath == null || _sDestpath == "")
                        {
                            strDestpath = FilePath(cCurrRestore.FileName);
                            strLongPathDestPath = cCurrRestore.FileName.Substring(0, 3);
                            WriteLog("(2.1) strDestPath - " + strDestpath + "; strNewDest - " + strLongPathDestPath);
                        }
                        else
                        {
                            string sVal = cCurrRestore.FileName.Substring(3, cCurrRestore.FileName.Length - 3);
                            if (sVal.IndexOf("\\") >= 0)
                            {
                                strDestpath = System.IO.Path.Combine(_sDestpath, FilePath(sVal));
                            }
                            else
                            {
                                strDestpath = _sDestpath;
                            }
                            
                            strLongPathDestPath = _sDestpath;
                            // Overrides the subfolder result just computed, so a long-path item
                            // sent to a chosen destination lands directly in _sDestpath rather
                            // than in a rebuilt subfolder.
                            strDestpath = strLongPathDestPath;
                            WriteLog("(2.2) sVal - " + sVal + "; strDestPath - " + strDestpath + "; strNewDest - " + strLongPathDestPath);
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failure in the path calculation is only logged; the method carries on with
                    // whatever had been assigned, possibly the empty strings set at the top of the
                    // try.
                    WriteLog("Excp(PR) - " + ex.Message , 0);
                }

                WriteLog("DPath - " + strDestpath);
                WriteLog("NewDPath - " + strLongPathDestPath);

                // From here on the long-path destination equals the normal destination, so the
                // roots computed above only reach the two log lines before it.
                strLongPathDestPath = strDestpath;

                // Marks extraction in progress; the error handler at the end only changes an item
                // whose Status is still below 4.
                cCurrRestore.Status = (int)RestoreStatus.RS_EXTRACTING;


                try
                {
                    // The folder is created before any copy or extraction writes into it. A
                    // failure is only logged and the restore goes on, since later steps may create
                    // or not need the folder.
                    DirectoryInfo newdir = new DirectoryInfo(strDestpath);
                    if (Directory.Exists(strDestpath) == false)
                    {
                        newdir.Create();
                    }
                }
                catch (Exception ex)
                {
                    WriteLog("Error in Creating Destination Directory, " + strDestpath + " Software might be able to overcome this error.1", 0);
                }



                WriteLog("PatchType - " + cCurrRestore.PatchType.ToString());
                // PatchType 1 with the base already on disk: the base is copied to the destination
                // instead of being extracted. Under a plugin the target folder comes from
                // DestFileName in mode 1, given the full destination file path; otherwise it is
                // strDestpath.
                if (cCurrRestore.PatchType == 1)
                {
                    if (cCurrRestore.bBaseExists)
                    {
                        WriteLog("Base File available in local directory, " + cCurrRestore.BasePatchName, 2);
                        try
                        {
                            FileInfo file = new FileInfo(cCurrRestore.BasePatchName);
                            string strNewDestPath = null;
                            if (cCurrRestore.PlugIn != null && cCurrRestore.PlugIn != "")
                            {
                                strNewDestPath = DestFileName(1, cCurrRestore.PlugIn, cCurrRestore.File, AppendBS(strDestpath) + FileNameOnly(cCurrRestore.FileName), false, cCurrRestore.DependentFolder);
                            }
                            else
                            {
                                strNewDestPath = strDestpath;
                            }

                            try
                            {
                                DirectoryInfo newdir = new DirectoryInfo(strNewDestPath);
                                if (Directory.Exists(strNewDestPath) == false)
                                {
                                    newdir.Create();
                                }
                            }
                            catch (Exception)
                            {
                                WriteLog("Error in Creating Destination Directory, " + strNewDestPath + " Software might be able to overcome this error.2", 0);
                            }
                            // Overwrites any existing file of that name. bRes is set after the
                            // try, so it is true whether or not the copy succeeded, and extraction
                            // is skipped either way.
                            file.CopyTo(AppendBS(strNewDestPath) + FileNameOnly(cCurrRestore.FileName), true);
                        }
                        catch (Exception ex)
                        {
                            WriteLog("Error in moving base file, " + ex.Message, 0);
                        }
                        bRes = true;
                    }
                }
                else if (cCurrRestore.PatchType == 2)
                {
                    // PatchType 2 with the patch already on disk: its path is kept for ApplyPatch
                    // and it is not extracted. Because bPatchExists is true it is also left in
                    // place after patching.
                    if (cCurrRestore.bPatchExists)
                    {
                        WriteLog("Patch File available in local directory, " + cCurrRestore.FileName, 2);
                        bRes = true;
                        strPatchName = cCurrRestore.PatchName;
                    }
                }

                // A locally found base or patch counts as extracted without touching the store.
                extracted = bRes;
                if (!bRes)
                {

                    try
                    {
                        // When isVHDVolumeCompleted is set, extraction is skipped and counted as
                        // done. Otherwise RestoreFile extracts the item using its own store name,
                        // attributes and encryption. The setup file and store names it returns
                        // through ref are used below to find the patch and the base. The zqx
                        // extension passed here also appears in the cache file deleted on success.
                        if (isVHDVolumeCompleted == false)
                        {
                            extracted = RestoreFile(cCurrRestore, cCurrRestore.FileName, cCurrRestore.Attrib, cCurrRestore.StoreName, cCurrRestore.EncryptMethod, cCurrRestore.PatchType, cCurrRestore.PlugIn, "zqx", strDestpath, false, ref strSetupFileName, ref strSetupStoreName, strLongPathDestPath, cCurrRestore.LocalFile, cCurrRestore.CSFile, cCurrRestore.SubFolder);
                        }
                        else
                        {
                            extracted = true;
                            WriteLog("FIB Volume Restore : " + isVHDVolumeCompleted, 0);
                        }
                    }
                    catch (Exception ex)
                    {
                        // If RestoreFile throws, extracted keeps the value of bRes, which is false
                        // here, so the item later ends as not restored.
                        if (isLongPathFilePresent == false)
                        {
                            WriteLog("Error in restoring file, " + ex.Message, 0);
                        }
                    }
                }
                WriteLog("File Extracted - " + extracted);
                if (extracted)
                {
                    // Patch path: a PatchType 2 item is rebuilt from base plus patch, and an item
                    // with a dependent file hands its base and patch to a plugin.
                    if (cCurrRestore.PatchType == 2 || cCurrRestore.HasDependentFile)
                    {
                        if (cCurrRestore.PatchType == 1)  // Existing base file. Have to apply patch to restore the patch file
                        {
                            // The just-extracted file becomes the patch under
                            // strPatchRefPath\Restore, and the dependent file, when present,
                            // becomes the base. Setting bPatchExists skips the setup-name lookup
                            // that follows.
                            strPatchName = AppendBS(AppendBS(strPatchRefPath) + "Restore") + FileNameOnly(cCurrRestore.FileName);
                            cCurrRestore.bPatchExists = true;
                            if (cCurrRestore.DependentFileExists)
                            {
                                cCurrRestore.bBaseExists = true;
                                cCurrRestore.BasePatchName = cCurrRestore.DependentFilename;
                            }
                            else
                            {
                                cCurrRestore.bBaseExists = false;
                                cCurrRestore.BasePatchName = null;
                            }
                        }

                        if (!(cCurrRestore.bPatchExists))
                        {
                            // With no known patch, the extracted patch is expected under
                            // strPatchRefPath\Restore with the setup file name from RestoreFile.
                            // With AES256 enabled (DisAES256 equal to "False") and EncryptMethod
                            // 7, a file found there is flagged as existing, which also keeps it
                            // from being deleted after patching.
                            strPatchName = AppendBS(strPatchRefPath) + "Restore\\" + FileNameOnly(strSetupFileName);
                            if (DisAES256 == "False" && cCurrRestore.EncryptMethod == 7 && File.Exists(strPatchName))
                            {
                                cCurrRestore.bPatchExists = true;
                            }
                        }
                        if (!cCurrRestore.bBaseExists)
                        {
                            // No base store name yet, so the base must be located and downloaded
                            // first. Its store name, subfolder, extension and date stamp are taken
                            // from strSetupStoreName, returned by RestoreFile; store method,
                            // encryption and attributes are copied from the patch item. If
                            // strSetupStoreName is empty, nothing is done, strBasePatchName stays
                            // null, and File.Exists below treats it as missing.
                            if (cCurrRestore.bStoreName == "" || cCurrRestore.bStoreName == null)
                            {
                                if (strSetupStoreName != "" && strSetupStoreName != null)
                                {
                                    cCurrRestore.bStoreName = FileNameOnlyFS(strSetupStoreName);
                                    cCurrRestore.bSubFolder = GetFilePathFS(strSetupStoreName);
                                    cCurrRestore.bExt = extFromNewFileName(strSetupStoreName);
                                    cCurrRestore.bDateStamp = timeStampfromFilename(cCurrRestore.bStoreName);
                                    cCurrRestore.bStoreMethod = cCurrRestore.StoreMethod;
                                    cCurrRestore.bEncryptMethod = cCurrRestore.EncryptMethod;
                                    cCurrRestore.bAttrib = cCurrRestore.Attrib;
                                    cCurrRestore.Status = (int)RestoreStatus.RS_DOWNLOADING;
                                    cCurrRestore.SubStatus = "Collecting Information to download Base File";

                                    // AddBaseDownload hands the item to the restore list; this
                                    // thread then polls once a second until something else moves
                                    // Status off RS_DOWNLOADING. There is no timeout, so it waits
                                    // as long as that takes.
                                    cRestList.AddBaseDownload(cCurrRestore);
                                    while (cCurrRestore.Status == (int)RestoreStatus.RS_DOWNLOADING)
                                    {
                                        WriteLog("Delay 1");
                                        System.Threading.Thread.Sleep(1000);

                                    }
                                    // Extracts the base as a PatchType 1 file under the store name
                                    // and subfolder just filled in. It passes EncryptMethod where
                                    // the branch below passes bEncryptMethod; here the two are
                                    // equal because bEncryptMethod was copied just above.
                                    extracted = RestoreFile(cCurrRestore, cCurrRestore.FileName, cCurrRestore.bAttrib, cCurrRestore.bStoreName, cCurrRestore.EncryptMethod, 1, cCurrRestore.PlugIn, "zqx", strDestpath, true, ref strSetupFileName, ref strSetupStoreName, strLongPathDestPath, cCurrRestore.LocalFile, cCurrRestore.CSFile, cCurrRestore.bSubFolder);
                                    if (extracted)
                                    {
                                        // strBasePatchName points at the downloaded base, as in the
                                        // branch below, for the existence check below.
                                        cCurrRestore.BasePatchName = AppendBS(strPatchRefPath) + FileNameOnly(strSetupFileName);
                                        strBasePatchName = (DisAES256 == "False" && cCurrRestore.EncryptMethod == 7) ? strSetupFileName : cCurrRestore.BasePatchName;
                                    }
                                    else
                                    {
                                        // fullProcess keeps the plain-file checks at the end from
                                        // running. Unless a plugin routine below sets fileSucceed,
                                        // the item ends as not restored.
                                        fullProcess = true;
                                        fileSucceed = false;
                                    }
                                }
                            }
                            else
                            {
                                try
                                {
                                    // Base store already known: extract it with the base's own
                                    // attributes, encryption, local and CS file values. If
                                    // RestoreFile returns false, it is retried once after a
                                    // one-second pause; an exception is logged and not retried.
                                    extracted = RestoreFile(cCurrRestore, cCurrRestore.FileName, cCurrRestore.bAttrib, cCurrRestore.bStoreName, cCurrRestore.bEncryptMethod, 1, cCurrRestore.PlugIn, "zqx", strDestpath, true, ref strSetupFileName, ref strSetupStoreName, strLongPathDestPath, cCurrRestore.BaseLocalFile, cCurrRestore.BaseCSFile, cCurrRestore.bSubFolder);
                                    if (!extracted)
                                    {
                                        WriteLog("Retry(PR) - " + cCurrRestore.FileName, 3);
                                        System.Threading.Thread.Sleep(1000);
                                        extracted = RestoreFile(cCurrRestore, cCurrRestore.FileName, cCurrRestore.bAttrib, cCurrRestore.bStoreName, cCurrRestore.bEncryptMethod, 1, cCurrRestore.PlugIn, "zqx", strDestpath, true, ref strSetupFileName, ref strSetupStoreName, strLongPathDestPath, cCurrRestore.BaseLocalFile, cCurrRestore.BaseCSFile, cCurrRestore.bSubFolder);
                                    }
                                }
                                catch (Exception ex)
                                {
                                    if (isLongPathFilePresent == false)
                                    {
                                        WriteLog("Excp(PR) - " + ex.Message, 0);
                                    }
                                }
                                if (extracted)
                                {
                                    // Where the extracted base lies: with AES256 enabled and
                                    // EncryptMethod 7 it is the setup file path itself; in every
                                    // other case it is a file of the same name directly under
                                    // strPatchRefPath.
                                    if (DisAES256 == "False")
                                    {
                                        if (cCurrRestore.EncryptMethod == 7)
                                        {
                                            strBasePatchName = strSetupFileName;
                                        }
                                        else
                                        {
                                            strBasePatchName = AppendBS(strPatchRefPath) + FileNameOnly(strSetupFileName);
                                        }
                                    }
                                    else
                                    {
                                        strBasePatchName = AppendBS(strPatchRefPath) + FileNameOnly(strSetupFileName);
                                    }                                    
                                }
                            }
                        }
                        else
                        {
                            // A base already on disk, including a dependent file chosen above, is
                            // used in place. Since bBaseExists is true it is not deleted
                            // afterwards.
                            strBasePatchName = cCurrRestore.BasePatchName;
                        }
                        // Both files must exist before anything is rebuilt or collected; if either
                        // is missing, the branch at the end records which message applies and
                        // fails the item.
                        if (System.IO.File.Exists(strBasePatchName) && System.IO.File.Exists(strPatchName))
                        {
                            // Without a dependent file, the check above means this is a PatchType
                            // 2 item, so the file is rebuilt here by ApplyPatch.
                            if (cCurrRestore.HasDependentFile == false)
                            {
                                // The output name follows the setup file name from RestoreFile,
                                // falling back to the item's FileName when none was returned, as
                                // when the patch was already on disk and nothing was extracted.
                                if (strSetupFileName != "" && strSetupFileName != null)
                                {
                                    sFileOnly = FileNameOnly(strSetupFileName);
                                }
                                else
                                {
                                    sFileOnly = FileNameOnly(cCurrRestore.FileName);
                                }
                                // DestFileName in mode 0 gives the output folder, which is created
                                // like the main destination, with failures only logged.
                                strNewDest = DestFileName(0, cCurrRestore.PlugIn, cCurrRestore.File, strDestpath, false, cCurrRestore.DependentFolder);
                                try
                                {
                                    DirectoryInfo newdir = new DirectoryInfo(strNewDest);
                                    if (Directory.Exists(strNewDest) == false)
                                    {
                                        newdir.Create();
                                    }
                                }
                                catch (Exception)
                                {
                                    WriteLog("Error in Creating Destination Directory, " + strNewDest + " Software might be able to overcome this error.3", 0);
                                }

                                // With AES256 enabled and EncryptMethod 7 the output takes the
                                // name of the item's File; otherwise the name chosen above.
                                if (DisAES256 == "False")
                                {
                                    if (cCurrRestore.EncryptMethod == 7)
                                    {
                                        strNewDest = AppendBS(strNewDest) + FileNameOnly(cCurrRestore.File);
                                    }
                                    else
                                    {
                                        strNewDest = AppendBS(strNewDest) + sFileOnly;
                                    }
                                }
                                else
                                {
                                    strNewDest = AppendBS(strNewDest) + sFileOnly;
                                }

                                try
                                {
                                    
                                    // origSize is the base's original size for PatchType 2 and
                                    // zero otherwise; ApplyPatch receives it together with the
                                    // item's own OrigSize.
                                    if (cCurrRestore.PatchType == 2)
                                    {
                                        origSize = cCurrRestore.bOrigSize;
                                    }
                                    else
                                    {
                                        origSize = 0;
                                    }
                                    // ApplyPatch runs only when bOrigSize is positive. With
                                    // bOrigSize zero or less, the base is copied over the output
                                    // as is, and PatchApplied is true whether or not that copy
                                    // happens.
                                    if (cCurrRestore.bOrigSize > 0)
                                    {
                                        PatchApplied = ApplyPatch(strBasePatchName, strPatchName, strNewDest, cCurrRestore.OrigSize, origSize);
                                    }
                                    else
                                    {
                                        PatchApplied = true;
                                        if (System.IO.File.Exists(strBasePatchName))
                                        {
                                            File.Copy(strBasePatchName, strNewDest, true);
                                        }
                                    }
                                }
                                catch (Exception ex)
                                {
                                    // An exception leaves PatchApplied false, so the item fails
                                    // below, but the temporary patch and base are still cleaned up
                                    // next. A failing patch delete is not caught here and reaches
                                    // the outer handler.
                                    WriteLog("Error in applying patch, " + ex.Message, 0);
                                }
                                if (cCurrRestore.bPatchExists == false)   // We have extracted patch file. We have to delete it
                                {
                                    if (System.IO.File.Exists(strPatchName))
                                    {
                                        WriteLog("Deleting(strPatchName) - " + strPatchName);
                                        File.Delete(strPatchName);
                                    }
                                }
                                if (cCurrRestore.bBaseExists == false)   // We have extracted Base file. We have to delete it
                                {
                                    if (System.IO.File.Exists(strBasePatchName))
                                    {
                                        // A failed base delete is swallowed so it cannot change
                                        // the outcome of the restore.
                                        try
                                        {
                                            WriteLog("Deleting(strBasePatchName) - " + strBasePatchName);
                                            File.Delete(strBasePatchName);
                                        }
                                        catch (Exception ex)
                                        {

                                        }
                                    }
                                }
                                // Success only updates SubStatus. fileSucceed is settled later, by
                                // the plain-file check at the end or by a plugin routine.
                                if (PatchApplied)
                                {
                                    cCurrRestore.SubStatus = "BitBackup update finished successfully.";
                                }
                                else
                                {
                                    fullProcess = true;
                                    fileSucceed = false;
                                }
                            }
                            else  // Collect the base and patch files for the plugin restore
                            {
                                if (cCurrRestore.PlugIn == "SQL Server")
                                {
                                    // SQL Server gets the two paths as strings, base first and
                                    // patch second, for SQLRestore.
                                    VSSIncremental.Add(strBasePatchName);
                                    VSSIncremental.Add(strPatchName);
                                }
                                else if (cCurrRestore.PlugIn == "Active Directory(VSS)" || cCurrRestore.PlugIn == "Exchange Server(VSS)" || cCurrRestore.PlugIn == "Exchange Server-Database Level")
                                {
                                    // The VSS plugins get PluginItem objects: the base as Full and
                                    // the patch as Differential. Their third argument, the slot
                                    // VSSCopyOnly fills below, is true for the base and false for
                                    // the patch.
                                    PluginItem objPlugin = new PluginItem(strBasePatchName, "Full", true, false);
                                    VSSIncremental.Add(objPlugin);
                                    objPlugin = new PluginItem(strPatchName, "Differential", false, false);
                                    VSSIncremental.Add(objPlugin);
                                }
                            }
                        }
                        else
                        {
                            // HasDependentFile picks the message shown. Either way the item is
                            // marked failed, and fullProcess skips the final file checks.
                            if (cCurrRestore.HasDependentFile == false)
                            {
                                cCurrRestore.SubStatus = "Error: Could not locate a Full or Differential Plugin file, try again";
                            }
                            else
                            {
                                cCurrRestore.SubStatus = "Error on Applying patch: Either BasePatch or the PatchFile doesn't exist, try again";
                            }
                            fullProcess = true;
                            fileSucceed = false;
                        }
                    }
                    else
                    {
                        // Not a patch item: with AES256 enabled and EncryptMethod 7 the local base
                        // and patch checks from the start run again. A base copied to the
                        // destination and found there is taken as restored at once.
                        if (DisAES256 == "False" && cCurrRestore.EncryptMethod == 7)
                        {
                            if (cCurrRestore.PatchType == 1)
                            {
                                if (cCurrRestore.bBaseExists)
                                {
                                    WriteLog("Base File available in local directory, " + cCurrRestore.BasePatchName, 2);
                                    try
                                    {
                                        FileInfo file = new FileInfo(cCurrRestore.BasePatchName);
                                        string strNewDestPath = null;
                                        if (cCurrRestore.PlugIn != null && cCurrRestore.PlugIn != "")
                                        {
                                            strNewDestPath = DestFileName(1, cCurrRestore.PlugIn, cCurrRestore.File, AppendBS(strDestpath) + FileNameOnly(cCurrRestore.FileName), false, cCurrRestore.DependentFolder);
                                        }
                                        else
                                        {
                                            strNewDestPath = strDestpath;
                                        }

                                        try
                                        {
                                            DirectoryInfo newdir = new DirectoryInfo(strNewDestPath);
                                            if (Directory.Exists(strNewDestPath) == false)
                                            {
                                                newdir.Create();
                                            }
                                        }
                                        catch (Exception)
                                        {
                                            WriteLog("Error in Creating Destination Directory, " + strNewDestPath + " Software might be able to overcome this error.2", 0);
                                        }
                                        file.CopyTo(AppendBS(strNewDestPath) + FileNameOnly(cCurrRestore.FileName), true);
                                        // Confirms the copy landed; fullProcess then keeps the end
                                        // checks from overriding fileSucceed.
                                        if (System.IO.File.Exists(AppendBS(strNewDestPath) + FileNameOnly(cCurrRestore.FileName)) == true)
                                        {
                                            fullProcess = true;
                                            fileSucceed = true;
                                        }
                                    }
                                    catch (Exception ex)
                                    {
                                        WriteLog("Error in moving base file, " + ex.Message, 0);
                                    }
                                    bRes = true;
                                }
                            }
                            else if (cCurrRestore.PatchType == 2)
                            {
                                if (cCurrRestore.bPatchExists)
                                {
                                    WriteLog("Patch File available in local directory, " + cCurrRestore.FileName, 2);
                                    bRes = true;
                                    strPatchName = cCurrRestore.PatchName;
                                }
                            }
                        }
                    }

                    // Final output folder for all later branches. When isVHDVolumeCompleted is
                    // set, it is not recomputed and strNewDest keeps any earlier value, possibly
                    // the empty string it started with.
                    if (isVHDVolumeCompleted == false)
                    {
                        strNewDest = DestFileName(0, cCurrRestore.PlugIn, cCurrRestore.File, strDestpath, false, cCurrRestore.DependentFolder);
                    }
                    else
                    {
                        WriteLog("FIB Volume Restore : " + isVHDVolumeCompleted, 0);
                    }

                    // Plugin dispatch: each known PlugIn value hands the restored data to its own
                    // routine, and the boolean result becomes fileSucceed. An exception there is
                    // logged and leaves fileSucceed unchanged.
                    if (cCurrRestore.PlugIn == "System State")
                    {
                        try
                        {
                            fileSucceed = PluginRestore(cCurrRestore.PlugIn, "SysState", AppendBS(strNewDest) + FileNameOnly(cCurrRestore.FileName));
                        }
                        catch (Exception ex)
                        {
                            WriteLog("Error in System State Restore, " + ex.Message, 0);
                        }
                    }
                    else if (cCurrRestore.PlugIn == "Active Directory")
                    {
                        try
                        {
                            fileSucceed = PluginRestore(cCurrRestore.PlugIn, "ActDir", AppendBS(strNewDest) + FileNameOnly(cCurrRestore.FileName));
                        }
                        catch (Exception ex)
                        {
                            WriteLog("Error in Active Directory Restore, " + ex.Message, 0);
                        }
                    }
                    else if (cCurrRestore.PlugIn == "Active Directory(VSS)" || cCurrRestore.PlugIn == "Exchange Server(VSS)" || cCurrRestore.PlugIn == "Exchange Server-Database Level")
                    {
                        try
                        {
                            if (cCurrRestore.PlugIn == "Active Directory(VSS)")
                            {
                                VSSCopyOnly = false; // for otb full restore adding copy only=false
                            }
                            // If no base and patch were collected above, the restored file alone
                            // is passed as one Full item.
                            if (VSSIncremental.Count <= 0)
                            {
                                PluginItem objPlugin = new PluginItem(AppendBS(strNewDest) + FileNameOnly(cCurrRestore.FileName), "Full", VSSCopyOnly, false);
                                VSSIncremental.Add(objPlugin);
                            }

                            // The database-level variant is handed to VssRestore under the
                            // Exchange Server(VSS) name, while the first argument keeps the real
                            // plugin name.
                            if (cCurrRestore.PlugIn == "Exchange Server-Database Level")
                            {
                                fileSucceed = VssRestore(cCurrRestore.PlugIn, "Exchange Server(VSS)", VSSIncremental);
                            }
                            else
                            {
                                fileSucceed = VssRestore(cCurrRestore.PlugIn, cCurrRestore.PlugIn, VSSIncremental);
                            }
                        }
                        catch (Exception ex)
                        {
                            WriteLog("Error in VSS Restore, " + ex.Message, 0);
                        }
                    }
                    else if (cCurrRestore.PlugIn == "SQL Server")
                    {
                        try
                        {
                            // SQLRestore receives the base and patch paths collected above; the
                            // list is empty when the item had no dependent file.
                            fileSucceed = SQLRestore(VSSIncremental);
                        }
                        catch (Exception ex)
                        {
                            WriteLog("Error in SQL Restore, " + ex.Message, 0);
                        }
                    }
                    else if (cCurrRestore.PlugIn == "SharePoint")
                    {
                        // The SharePoint mode depends on the folder name GetUpOneFolderLevel
                        // returns for the file's directory: Site Collections selects that mode,
                        // and anything else selects Backup Items. Exceptions here are not caught
                        // locally.
                        string restorePath = AppendBS(strNewDest) + FileNameOnly(cCurrRestore.FileName);
                        string strDirectory = System.IO.Path.GetDirectoryName(cCurrRestore.FileName);
                        string strUpFolder = GetUpOneFolderLevel(strDirectory);
                        if (strUpFolder == "Site Collections")
                        {
                            fileSucceed = SharePointRestore(restorePath, "Site Collections");
                        }
                        else
                        {
                            fileSucceed = SharePointRestore(restorePath, "Backup Items");
                        }
                    }
                    else if (cCurrRestore.PlugIn == "Exchange Server")
                    {
                        // Exchange data is not restored here. The item is queued with
                        // AddExchangeItem and counted as restored at once. The method then returns
                        // before the final status logic, so it does not set Status to
                        // RS_EXTRACTED, does not delete the cached store files, and writes no
                        // final log lines.
                        cCurrRestore.SubStatus = "Waiting for Exchange Data to be Restored...";
                        WriteLog(cCurrRestore.SubStatus);
                        WriteLog("cCurrRestore.File : " + cCurrRestore.File);
                        WriteLog("cCurrRestore.FileName : " + cCurrRestore.FileName);
                        cCurrRestore.ExchangeItem = cCurrRestore.File;
                        cRestList.AddExchangeItem(cCurrRestore.File);
                        cCurrRestore.ExtractinProgress = false;
                        cRestList.IncrementRestoreCount();
                        cRestList.AddRestoredBytes(cCurrRestore.OrigSize);
                        fileSucceed = true;
                        return;
                    }
                    else if (cCurrRestore.PlugIn != null && cCurrRestore.PlugIn.Length >= 14)
                    {
                        // Queued the same way when the 15 characters after the first spell
                        // Exchange Server; here the PlugIn value itself is recorded as the
                        // Exchange item.
                        if (cCurrRestore.PlugIn.Substring(1, 15) == "Exchange Server")
                        {
                            cCurrRestore.SubStatus = "Waiting for Exchange Data to be Restored...";
                            cCurrRestore.ExchangeItem = cCurrRestore.PlugIn;
                            cRestList.AddExchangeItem(cCurrRestore.PlugIn);
                            cCurrRestore.ExtractinProgress = false;
                            cRestList.IncrementRestoreCount();
                            cRestList.AddRestoredBytes(cCurrRestore.OrigSize);
                            fileSucceed = true;
                            return;
                        }
                    }
                    else if (fullProcess == false)
                    {
                        // Plain files whose outcome is not settled yet count as restored when the
                        // file exists in the output folder, checked with LongPathFile. A FileName
                        // containing ? is accepted without a check.
                        if (Microsoft.Experimental.IO.LongPathFile.Exists(AppendBS(strNewDest) + FileNameOnly(cCurrRestore.FileName)))
                        {
                            fileSucceed = true;
                        }else if(cCurrRestore.FileName.Contains("?"))
                        {
                            fileSucceed = true;
                        }
                        
                        //Longpath file validation
                        if (fileSucceed == false)
                        {
                            try
                            {
                                // For long-path items, whose File and FileName were swapped at the
                                // start, two lower-cased names are tried under
                                // strLongPathDestPath. First FileName's name is tried with nothing
                                // inserted between folder and name, then File's name after
                                // AppendBS.
                                if (cCurrRestore.LPathID > 0)
                                {
                                    WriteLog("(LP) - " + strLongPathDestPath + FileNameOnly(cCurrRestore.FileName.ToLower()), 0);
                                    if (Microsoft.Experimental.IO.LongPathFile.Exists(strLongPathDestPath + FileNameOnly(cCurrRestore.FileName.ToLower())))
                                    {
                                        fileSucceed = true;
                                    }
                                    else if (Microsoft.Experimental.IO.LongPathFile.Exists(AppendBS(strLongPathDestPath) + FileNameOnly(cCurrRestore.File.ToLower())))
                                    {
                                        fileSucceed = true;
                                    }
                                }                                    
                            }
                            catch(Exception ex)
                            {
                                WriteLog("Error(LP) - " + ex.Message,0);
                            }
                        }

                        //checking LP 238
                        if (fileSucceed == false)
                        {
                            try
                            {
                                string newStrDestPath = AppendBS(strNewDest) + FileNameOnly(cCurrRestore.FileName);
                                // If the full output path is over 238 characters, the file is also
                                // looked for at the drive root. D:\Deep\...\a.txt is cut to D:,
                                // and AppendBS of that plus a.txt is checked. Any exception in
                                // this check is ignored.
                                if (newStrDestPath.Length > 238)
                                {
                                    newStrDestPath = newStrDestPath.Substring(0, 2);
                                    if (System.IO.File.Exists(AppendBS(newStrDestPath) + FileNameOnly(cCurrRestore.FileName)) == true)
                                    {
                                        WriteLog("Longpath file restored - " + AppendBS(newStrDestPath) + FileNameOnly(cCurrRestore.FileName), 0);
                                        fileSucceed = true;
                                    }
                                }
                            }
                            catch
                            {

                            }
                        }

                        
                    }
                }
                else
                {
                    // Nothing was extracted; the item fails unless its PatchName or PlugIn matches
                    // one of the kinds accepted below.
                    fileSucceed = false;
                }
                // Success is added to the restored totals first. Then the store file under
                // strRefPath and its .zqx copy under strRefPath\Cache are deleted; a delete
                // failure goes to the outer handler.
                if (fileSucceed)
                {
                    WriteLog("File Restored : " + cCurrRestore.FileName, 3);
                    cCurrRestore.Status = (int)RestoreStatus.RS_EXTRACTED; //  Completed the operation for single file
                    cRestList.AddRestoredBytes(cCurrRestore.OrigSize);
                    cRestList.IncrementRestoreCount();
                    string sFullpath = "";
                    if (System.IO.File.Exists(strRefPath + "\\" + cCurrRestore.StoreName))
                    {
                        sFullpath = strRefPath + "\\" + cCurrRestore.StoreName;
                        WriteLog("Deleting(sFullpath1) - " + sFullpath);
                        File.Delete(strRefPath + "\\" + cCurrRestore.StoreName);
                    }
                    if (System.IO.File.Exists(strRefPath + "\\Cache\\" + cCurrRestore.StoreName + ".zqx"))
                    {
                        sFullpath = strRefPath + "\\Cache\\" + cCurrRestore.StoreName + ".zqx";
                        WriteLog("Deleting(sFullpath2) - " + sFullpath);
                        File.Delete(strRefPath + "\\Cache\\" + cCurrRestore.StoreName + ".zqx");
                    }
                    // ResetMarkedFile is called with the item's RcdID. Status is checked again
                    // after it before MoveLongPathFileToDest, which receives strLongPathDestPath,
                    // equal to strDestpath since the start.
                    ResetMarkedFile(cCurrRestore.RcdID);
                    if (cCurrRestore.Status == (int)RestoreStatus.RS_EXTRACTED)
                    {
                        MoveLongPathFileToDest(strLongPathDestPath);
                    }
                }
                else
                {
                    // A failed check still counts as success for PatchName VMBackup or Hyperv and
                    // for the Full Image Backup plugin. These are matched on PatchName for the
                    // first two and PlugIn for the third, and are not verified on disk here.
                    if (cCurrRestore.PatchName == "VMBackup")
                    {
                        cRestList.AddRestoredBytes(cCurrRestore.OrigSize);
                        cRestList.IncrementRestoreCount();
                        cCurrRestore.Status = (int)RestoreStatus.RS_EXTRACTED; //Completed Vm restore as Success;
                        ResetMarkedFile(cCurrRestore.RcdID);
                    }
                    else if (cCurrRestore.PatchName == "Hyperv")
                    {
                        cRestList.AddRestoredBytes(cCurrRestore.OrigSize);
                        cRestList.IncrementRestoreCount();
                        cCurrRestore.Status = (int)RestoreStatus.RS_EXTRACTED; //Completed Vm restore as Success;
                        ResetMarkedFile(cCurrRestore.RcdID);
                    }
                    else if (cCurrRestore.PlugIn == "Full Image Backup")
                    {
                        cRestList.AddRestoredBytes(cCurrRestore.OrigSize);
                        cRestList.IncrementRestoreCount();
                        cCurrRestore.Status = (int)RestoreStatus.RS_EXTRACTED; //Completed image restore as Success;
                        ResetMarkedFile(cCurrRestore.RcdID);
                    }
                    else
                    {
                        // Status 5 marks a failed item, the same code the error handler uses. Its
                        // size goes to the not-restored total.
                        cCurrRestore.Status = 5;
                        cRestList.AddNotRestoredBytes(cCurrRestore.OrigSize);
                        cRestList.IncrementRestoreErrorCount();
                        WriteLog("Not restored - " + cCurrRestore.FileName);
                    }
                    // Only the plain store file is deleted on this path; the .zqx cache copy is
                    // left in place.
                    string sFullpath = "";
                    if (System.IO.File.Exists(strRefPath + "\\" + cCurrRestore.StoreName))
                    {
                        sFullpath = strRefPath + "\\" + cCurrRestore.StoreName;
                        WriteLog("Deleting(sFullpath1) - " + sFullpath);
                        File.Delete(strRefPath + "\\" + cCurrRestore.StoreName);
                    }
                }

                // Normal end: ExtractinProgress is cleared whether the item succeeded or failed.
                cCurrRestore.ExtractinProgress = false;
            }
            catch (Exception ex)
            {
                // Any exception not caught above ends here. The totals change only if Status is
                // still below 4, so an item already moved to 4 or higher keeps its status. In that
                // case fileSucceed decides between the restored and failed totals.
                cCurrRestore.ExtractinProgress = false;
                WriteLog("Error in ProcessRestore - Error Routine. Error: " + ex.Message + " File Restore Status: " + cCurrRestore.Status, 0);
                if (cCurrRestore.Status < 4)
                {
                    if (fileSucceed)
                    {
                        WriteLog("File restored(ex) - " + cCurrRestore.FileName);
                        cCurrRestore.Status = (int)RestoreStatus.RS_EXTRACTED; //  Completed the operation for single file
                        cRestList.AddRestoredBytes(cCurrRestore.OrigSize);
                        cRestList.IncrementRestoreCount();
                        ResetMarkedFile(cCurrRestore.RcdID);
                    }
                    else
                    {
                        cCurrRestore.Status = 5;
                        cRestList.AddNotRestoredBytes(cCurrRestore.OrigSize);
                        cRestList.IncrementRestoreErrorCount();

                    }
                }
                WriteLog("Error in ProcessRestore - Error Routine End", 0);
            }

            // These lines run after the normal end and after the error handler, but not after the
            // Exchange early returns.
            WriteLog("Status Update - " + cCurrRestore.FileName + "; Status - " + cCurrRestore.Status);
            WriteLog("cRestoreList.RestoreErrorCount - " + cRestoreList.RestoreErrorCount);
        }
        #endregion
    }
}
