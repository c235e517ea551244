/*
 * Turns the rows of an OLE DB catalog query into restore entries for the form, one cRestore object
 * per row appended to GarleVikUI.cRestoreList. For each row the source path comes from the form's
 * dsLPaths256 table when the row has a nonzero LPathID, and otherwise from the OrigName column.
 * Nullable columns fall back to empty strings, zero or the current time. Rows whose SetName is
 * VMware get a derived plugin folder and a fixed patch tag, and they set Manager fields that
 * persist after the call. Manager.strLPBSID and Manager.strLPID are reset first, and strLPBSID
 * ends up holding the ID of the last row read.
 */
using System;
using System.Collections;
using System.Windows.Forms;

using System.Data.OleDb;

using Restore.UIControls;



namespace CalbeZo
{
    public partial class calbeZo : Form
    {
        #region "Methods"
        /// <summary>
        /// Reads every catalog row from the reader into a cRestore entry appended to
        /// GarleVikUI.cRestoreList, updating the status line once per row. Any exception is logged
        /// and swallowed, so rows read before the failure stay in the list and the reader is then
        /// left open.
        /// </summary>
        private void get_Million_Data(OleDbDataReader oleReader)
        {
            try
            {
                // The entry is written before any row is read, so the log shows the call even when
                // the reader is null or the query returned no rows.
                Manager.WriteLog("CALLING get_Million_Data((ctrl))...");
                long iID = 0;
                long iCount = 0;
                long iLPBackupSetID = 0;
                string strCurrFolder = "";
                bool bLPExists = false;
                long lLPathID = 0;
                string strFilename;
                string strExt;
                string strSubfolder = "";
                long iSetNameID;
                DateTime dtDateStamp;
                string strAttributes;
                string strStoreName = "";
                int iStoreMethod;
                int iEncryptMethod = 0;
                double dOrigSize;
                double dPrepSize;
                int iPatchNum;
                string sPluginName;
                string strDepFolder = "";
                string strFullPFolder = "";
                string strPatchName = "";

                string strPatchPath = "";
                bool bPatchExists = false;
                //----
                cRestore ctrl;

                // Both shared values are reset on every call. strLPID becomes "0" because
                // iLPBackupSetID is still 0 here, and strLPBSID is empty until the first row is
                // read.
                Manager.strLPBSID = ""; // last Backup SetID
                Manager.strLPID = iLPBackupSetID.ToString(); // initialze to 0

                // Declared outside the row loop on purpose, so a VMware row can compare against
                // the folder kept from the previous row. strVMFolderAry collects each distinct
                // derived VMware folder once.
                String strVMFolder = "";
                ArrayList strVMFolderAry = new ArrayList();
                //-------

                if (oleReader != null)
                {
                    //------------- test sql data -------------
                    while (oleReader.Read())
                    {
                        // A missing or DBNull ID becomes 0. A value outside the Int32 range makes
                        // Convert.ToInt32 throw, which ends the whole load through the catch block
                        // below.
                        if (oleReader["ID"] != null && oleReader["ID"] != DBNull.Value)
                        {
                            iID = System.Convert.ToInt32(oleReader["ID"]);
                        }
                        else { iID = 0; }

                        strCurrFolder = "";
                        // Whichever branch runs, the field holds the current row's ID, so after
                        // the loop it names the last row read.
                        if (Manager.strLPBSID == "")
                        {
                            Manager.strLPBSID = iID.ToString();
                        }
                        else
                        {
                            Manager.strLPBSID = iID.ToString();
                        }

                        string strLPID = "";
                        if (oleReader["LPathID"] != null && oleReader["LPathID"] != DBNull.Value)
                        {
                            strLPID = System.Convert.ToString(oleReader["LPathID"]);
                        }
                        else { strLPID = ""; }
                        // The long-path state is reset for each row, so one row's LPathID cannot
                        // carry over to a row that has none.
                        lLPathID = 0;
                        bLPExists = false;
                        // A null, empty, "0" or space-padded "0" LPathID counts as no long path,
                        // and the OrigName path is kept.
                        if (!string.IsNullOrEmpty(strLPID) && strLPID.Trim() != "0")
                        {
                            bLPExists = true;
                            lLPathID = System.Convert.ToInt32(strLPID);
                            Manager.WriteLog("LPathID - " + lLPathID.ToString());
                        }

                        // A DBNull OrigName is read as an empty string. The empty-string fallback
                        // below then only re-reads the same column.
                        strCurrFolder = oleReader.IsDBNull(oleReader.GetOrdinal("OrigName")) ? "" : oleReader.GetString(oleReader.GetOrdinal("OrigName"));
                        if (bLPExists)
                        {
                            // The table is searched linearly and the first row with a matching
                            // LPathID wins. If the table is null, empty or has no match,
                            // strCurrFolder keeps its OrigName value.
                            if (dsLPaths256 != null && dsLPaths256.Rows.Count > 0)
                            {
                                for (int iLPIndex = 0; iLPIndex < dsLPaths256.Rows.Count; iLPIndex++)
                                {
                                    if (lLPathID == System.Convert.ToInt32(dsLPaths256.Rows[iLPIndex]["LPathID"]))
                                    {
                                        // Example: SourceFolder "C:\data" and SourceFile "a.txt"
                                        // give "C:\data\a.txt". The backslash is always inserted,
                                        // even if SourceFolder already ends with one.
                                        strCurrFolder = System.Convert.ToString(dsLPaths256.Rows[iLPIndex]["SourceFolder"])
                                                        + @"\" +
                                                        System.Convert.ToString(dsLPaths256.Rows[iLPIndex]["SourceFile"]);
                                        break;
                                    }
                                }
                            }
                        }
                        if (strCurrFolder == string.Empty)
                        {
                            if (oleReader["OrigName"] != null && oleReader["OrigName"] != DBNull.Value && System.Convert.ToString(oleReader["OrigName"]) != "")
                            {
                                strCurrFolder = System.Convert.ToString(oleReader["OrigName"]);
                            }
                            else { strCurrFolder = ""; }
                        }
                        //--- assing variables --------------
                        if (oleReader["File"] != null && oleReader["File"] != DBNull.Value && System.Convert.ToString(oleReader["File"]) != "")
                        {
                            strFilename = System.Convert.ToString(oleReader["File"]);
                        }
                        else
                        {
                            // When the File column is empty, the entry's file name becomes the
                            // whole source path resolved above, either the long path or OrigName.
                            strFilename = strCurrFolder;
                        }

                        if (oleReader["File"] != null && oleReader["File"] != DBNull.Value && System.Convert.ToString(oleReader["File"]) != "")
                        {
                            strFilename = System.Convert.ToString(oleReader["File"]);
                        }
                        else
                        {
                            strFilename = strCurrFolder;
                        }

                        if (oleReader["Extension"] != null && oleReader["Extension"] != DBNull.Value && System.Convert.ToString(oleReader["Extension"]) != "")
                        {
                            strExt = System.Convert.ToString(oleReader["Extension"]);
                        }
                        else { strExt = ""; }

                        if (oleReader["SetNameID"] != null && oleReader["SetNameID"] != DBNull.Value && System.Convert.ToString(oleReader["SetNameID"]) != "")
                        {
                            iSetNameID = System.Convert.ToInt32(oleReader["SetNameID"]);
                        }
                        else { iSetNameID = 0; }

                        if (oleReader["DateStamp"] != null && oleReader["DateStamp"] != DBNull.Value && System.Convert.ToString(oleReader["DateStamp"]) != "")
                        {
                            // A row without a DateStamp is stamped with the time of loading, not
                            // with a stored value.
                            dtDateStamp = System.Convert.ToDateTime(oleReader["DateStamp"]);
                        }
                        else { dtDateStamp = DateTime.Now; }

                        if (oleReader["Attributes"] != null && oleReader["Attributes"] != DBNull.Value && System.Convert.ToString(oleReader["Attributes"]) != "")
                        {
                            // The stored Attributes text goes through GarleVikUI.DecryptString
                            // before it is kept. Empty or missing values skip decryption and give
                            // "".
                            strAttributes = GarleVikUI.DecryptString(System.Convert.ToString(oleReader["Attributes"]));
                        }
                        else { strAttributes = ""; }

                        if (oleReader["StoreMethod"] != null && oleReader["StoreMethod"] != DBNull.Value && System.Convert.ToString(oleReader["StoreMethod"]) != "")
                        {
                            // Convert.ToInt16 throws for values outside the short range, and that
                            // aborts the load through the catch block.
                            iStoreMethod = System.Convert.ToInt16(oleReader["StoreMethod"]);
                        }
                        else { iStoreMethod = 0; }

                        // StoreMethod 0 builds the stored name from Filename and Extension. For
                        // example "abc" and "txt" give "abc.txt", and an empty Extension gives
                        // "abc.". Any other method takes StoreName as it is.
                        if (iStoreMethod == 0)
                        {
                            if (oleReader["Filename"] != null && oleReader["Filename"] != DBNull.Value && System.Convert.ToString(oleReader["Filename"]) != "")
                            {
                                strStoreName = System.Convert.ToString(oleReader["Filename"]) + "." + strExt;
                            }
                            else { strStoreName = ""; }
                        }
                        else
                        {
                            if (oleReader["StoreName"] != null && oleReader["StoreName"] != DBNull.Value && System.Convert.ToString(oleReader["StoreName"]) != "")
                            {
                                strStoreName = System.Convert.ToString(oleReader["StoreName"]);
                            }
                            else { strStoreName = ""; }
                        }

                        if (oleReader["EncryptMethod"] != null && oleReader["EncryptMethod"] != DBNull.Value && System.Convert.ToString(oleReader["EncryptMethod"]) != "")
                        {
                            iEncryptMethod = System.Convert.ToInt16(oleReader["EncryptMethod"]);
                        }
                        else { iEncryptMethod = 0; }

                        if (oleReader["SubFolder"] != null && oleReader["SubFolder"] != DBNull.Value && System.Convert.ToString(oleReader["SubFolder"]) != "")
                        {
                            strSubfolder = System.Convert.ToString(oleReader["SubFolder"]);
                        }
                        else { strSubfolder = ""; }

                        if (oleReader["OrigSize"] != null && oleReader["OrigSize"] != DBNull.Value && System.Convert.ToString(oleReader["OrigSize"]) != "")
                        {
                            dOrigSize = System.Convert.ToDouble(oleReader["OrigSize"]);
                        }
                        else { dOrigSize = 0; }

                        if (oleReader["PrepSize"] != null && oleReader["PrepSize"] != DBNull.Value && System.Convert.ToString(oleReader["PrepSize"]) != "")
                        {
                            dPrepSize = System.Convert.ToDouble(oleReader["PrepSize"]);
                        }
                        else { dPrepSize = 0; }

                        if (oleReader["Patch"] != null && oleReader["Patch"] != DBNull.Value && System.Convert.ToString(oleReader["Patch"]) != "")
                        {
                            iPatchNum = System.Convert.ToInt32(oleReader["Patch"]);
                        }
                        else { iPatchNum = 0; }

                        if (oleReader["Plugin"] != null && oleReader["Plugin"] != DBNull.Value && System.Convert.ToString(oleReader["Plugin"]) != "")
                        {
                            sPluginName = System.Convert.ToString(oleReader["Plugin"]);
                        }
                        else { sPluginName = ""; }

                        if (oleReader["DependentFolder"] != null && oleReader["DependentFolder"] != DBNull.Value && System.Convert.ToString(oleReader["DependentFolder"]) != "")
                        {
                            strDepFolder = System.Convert.ToString(oleReader["DependentFolder"]);
                        }
                        else { strDepFolder = ""; }

                        // A DependentFolder of exactly "Full" is stored as empty. Any other value
                        // is passed through unchanged.
                        if (strDepFolder == "Full") { strDepFolder = ""; }

                        if (oleReader["FullPFolder"] != null && oleReader["FullPFolder"] != DBNull.Value && System.Convert.ToString(oleReader["FullPFolder"]) != "")
                        {
                            strFullPFolder = System.Convert.ToString(oleReader["FullPFolder"]);
                        }
                        else { strFullPFolder = ""; }

                        if (oleReader["PatchName"] != null && oleReader["PatchName"] != DBNull.Value && System.Convert.ToString(oleReader["PatchName"]) != "")
                        {
                            strPatchName = System.Convert.ToString(oleReader["PatchName"]);
                            if (strPatchName != null || strPatchName != "" || strPatchName != " ")
                            {
                                // The stored patch path is the result of getPatchRefPath, passed
                                // through GarleVikUI.AppendBS, followed by the PatchName value.
                                // When PatchName is missing, strPatchPath is set to null instead,
                                // so no value carries over from the previous row.
                                strPatchPath = GarleVikUI.AppendBS(getPatchRefPath()) + strPatchName;
                            }
                        }
                        else { strPatchPath = null; }
                        bPatchExists = false;
                        // File.Exists returns false instead of throwing for a path that is missing
                        // or malformed, so bPatchExists only records whether the file is present
                        // at load time.
                        if (strPatchPath != null && System.IO.File.Exists(strPatchPath)) { bPatchExists = true; }
                        //----------------------------------------------------------------------------						

                        if (oleReader["SetName"] != null && oleReader["SetName"] != DBNull.Value
                            && System.Convert.ToString(oleReader["SetName"]) == "VMware")
                        {
                            // strVMFolder carries over between consecutive VMware rows and is
                            // cleared by the first non-VMware row. In every branch sPluginName
                            // ends up as strFilename's folder with its file-name part swapped for
                            // that of strCurrFolder; the Plugin column value read earlier is
                            // discarded for these rows.
                            if (strVMFolder == "")
                            {
                                strVMFolder = strFilename;
                                // string.Replace swaps every occurrence of the substring returned
                                // for strVMFolder, not only the last one, so a name that also
                                // appears inside a folder segment is replaced there too.
                                sPluginName = strVMFolder.Replace(GarleVikUI.FileNameOnly(strVMFolder),
                                                                   GarleVikUI.FileNameOnly(strCurrFolder));
                            }
                            else
                            {
                                // At this point sPluginName still holds the current row's Plugin
                                // column. If it matches the folder kept from the previous VMware
                                // row, strVMFolder is kept; otherwise it is replaced by this row's
                                // file name before the plugin folder is derived.
                                if (sPluginName != strVMFolder)
                                {
                                    strVMFolder = strFilename;
                                    sPluginName = strVMFolder.Replace(GarleVikUI.FileNameOnly(strVMFolder),
                                                                       GarleVikUI.FileNameOnly(strCurrFolder));
                                }
                                else
                                {
                                    sPluginName = strVMFolder.Replace(GarleVikUI.FileNameOnly(strVMFolder),
                                                                       GarleVikUI.FileNameOnly(strCurrFolder));
                                }
                            }
                            //----------
                            if (strPatchPath != null) { strPatchPath = strPatchPath.Replace("BitBackup", "VMBackup"); }
                            // This assignment overwrites the Replace above, so every VMware row
                            // always carries the literal "VMware" folder tag "VMBackup" as its
                            // PatchName. When the row had no PatchName, strPatchPath is null here
                            // and the Replace above is skipped.
                            strPatchPath = "VMBackup";
                            //--------------
                            if (strVMFolderAry.Count > 0)
                            {
                                // Contains uses string equality, so each derived folder is added
                                // only once, in the order it was first seen.
                                if (!strVMFolderAry.Contains(sPluginName))
                                {
                                    strVMFolderAry.Add(sPluginName);
                                }
                            }
                            else
                            {
                                strVMFolderAry.Add(sPluginName);
                            }

                            // These Manager fields are only written for VMware rows and are not
                            // cleared here. After the loop strVMFilePath holds the last VMware
                            // row's path, and bSIsVMBackup stays true once any VMware row was
                            // seen.
                            Manager.strVMFilePath = strCurrFolder;
                            Manager.bSIsVMBackup = true;
                        }
                        else
                        {
                            strVMFolder = "";
                        }

                        //-------------------
                        ctrl = new cRestore(iID, strFilename, strExt, strSubfolder, iSetNameID, dtDateStamp, strAttributes,
                                            strFilename, iStoreMethod, strStoreName, iEncryptMethod, sPluginName, strCurrFolder,
                                            dOrigSize, dPrepSize, System.Convert.ToInt64(iPatchNum), "", false, "", lLPathID);

                        ctrl.bPathID = bLPExists;
                        ctrl.FullPFolder = strFullPFolder;
                        // PatchName receives the full combined path, or null when the row had
                        // none, or "VMBackup" for VMware rows, rather than the bare PatchName
                        // column.
                        ctrl.PatchName = strPatchPath;
                        ctrl.bPatchExists = bPatchExists;
                        ctrl.DependentFolder = strDepFolder;

                        GarleVikUI.cRestoreList.Add(ctrl);
                        //-----------------------

                        iCount += 1;
                        // With bLoadCustom set, the message text is read from the "restore"
                        // section of langfile on every row, and "Restoring ..." is used when the
                        // key is absent. Example status text after three rows: "Restoring ... (3)
                        // file(s)".
                        if (bLoadCustom)
                        {
                            sMsg1 = GetIniFileString(langfile, "restore", "MsgLoading", "Restoring ...");
                        }
                        else
                        {
                            sMsg1 = "Restoring ...";
                        }
                        GarleVikUI.AddStatus(sMsg1 + " (" + iCount + ") file(s)");
                    }
                    // The reader is only closed after every row has been read. A null reader skips
                    // the loop and leaves the list unchanged.
                    oleReader.Close();
                }
            }
            catch (Exception ex)
            {
                // Only the exception message is logged. The caller is not told, and it cannot tell
                // a partial list from a complete one.
                Manager.WriteLog("Excp(get_Million_Data(UI)) - " + ex.Message);
            }
        }
        #endregion
    }
}
