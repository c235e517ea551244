/*
 * Turns catalog rows into restore entries, keeps a marked-file count query in the database, marks
 * or unmarks catalog rows for restore by path prefix, and rebuilds the catalog views these queries
 * read from. get_Million_Data walks a SqlDataReader row by row, fills any missing column with a
 * default, and appends one cRestore per row to cRestoreList while reporting progress.
 * check_View_Marked_Count must run before get_Marked_Count, because the second only selects from
 * vwGetMarkedCount, which the first creates. The marking methods and AddView_FullCatalogLatest
 * read vw_Full_Catalog, so that view has to exist first. Across this code the SQL text depends on
 * Manager.DBType, lngSetID, chkLatest and the shared clause fields sWhereClause, sPlugInCheck and
 * sGroupByClause.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace Restore.UIControls
{
    public partial class RestoreUIControl : UserControl
    {
        /// <summary>
        /// Builds one cRestore per reader row and appends it to cRestoreList. Each column that is
        /// DBNull or empty falls back to a default (0, "", or the current time), so an incomplete
        /// row never stops the loop. Any exception is logged and ends the read, but entries already
        /// added stay in the list.
        /// </summary>
        private void get_Million_Data(SqlDataReader sqlReader)
        {
            try
            {
                Manager.WriteLog("CALLING get_Million_Data(SQL)...");
                long lngCatID;
                string strOrigName;
                string strFilename;
                string strExt;
                string strSubFolder;
                long lngSetNameID;
                DateTime dtTimeStamp;
                string strAttrib;
                string strActualName;
                Int16 lStoreMethod;
                string strStoreName;
                Int16 lEncryptMethod;
                string strPlugin;
                double dTotalBytes;
                double dCompBytes;
                Int64 lComp;
                string strDepFolder;
                string strFFolder;
                string strPatchname;
                string strPatchPath = "";
                bool bExists = false;
                Int64 nLpathID = 0;
                bool bPathId = false;
                string strVMFullPath = "";
                string strMarkedVM = "";
                ArrayList colLpaths = new ArrayList();
                ArrayList colSelPaths = new ArrayList();

                // Publishes the current set id and the long-path dataset on Manager before any row
                // is read, and clears the last-ID holder.
                Manager.strLPBSID = "";
                Manager.strLPID = lngSetID.ToString();
                Manager.objds256 = dsLPaths256;

                int i = 0;
                if (sqlReader != null)
                {
                    while (sqlReader.Read())
                    {
                        // ID goes through Convert.ToInt32 even though it is held in a long. An ID
                        // above the Int32 range throws OverflowException, which the outer catch
                        // turns into the end of loading.
                        if (!sqlReader["ID"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["ID"]) != ""))
                        {
                            lngCatID = Convert.ToInt32(sqlReader["ID"]);
                        }
                        else
                        {
                            lngCatID = 0;
                        }

                        strOrigName = "";

                        // Both branches store this row's ID, so after the loop Manager.strLPBSID
                        // holds the ID of the last row read.
                        if (Manager.strLPBSID == "")
                        {
                            Manager.strLPBSID = lngCatID.ToString();
                        }
                        else
                        {
                            Manager.strLPBSID = lngCatID.ToString();
                        }
                        cRestore cRestoreFile;

                        // A DBNull LPathID converts to "". Empty or "0" means the row has no
                        // long-path record. For example "42" gives bPathId true and nLpathID 42.
                        string strPathID = Convert.ToString(sqlReader.GetValue(sqlReader.GetOrdinal("LPathID")));
                        nLpathID = 0;
                        bPathId = false;
                        if (!string.IsNullOrEmpty(strPathID) && strPathID.Trim() != "0")
                        {
                            bPathId = true;
                            nLpathID = Convert.ToInt32(strPathID);
                            Manager.WriteLog("LPathID - " + nLpathID.ToString());
                        }

                        // Convert.ToString turns a DBNull OrigName into an empty string, so
                        // strOrigName is never null after this block.
                        strOrigName = Convert.ToString(sqlReader.GetValue(sqlReader.GetOrdinal("OrigName")));
                        if (strOrigName == string.Empty)
                        {
                            if (!sqlReader["OrigName"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["OrigName"]) != ""))
                            {
                                strOrigName = Convert.ToString(sqlReader["OrigName"]);
                            }
                            else
                            {
                                strOrigName = "";
                            }
                        }

                        // The on-tape name falls back to OrigName when the File column is blank.
                        if (!sqlReader["File"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["File"]) != ""))
                        {
                            strFilename = Convert.ToString(sqlReader["File"]);
                        }
                        else
                        {
                            strFilename = strOrigName;
                        }

                        // This is file or directory name on tape
                        if (!sqlReader["File"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["File"]) != ""))
                        {
                            strFilename = Convert.ToString(sqlReader["File"]);
                        }
                        else
                        {
                            strFilename = strOrigName;
                        }

                        if (!sqlReader["Extension"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["Extension"]) != ""))
                        {
                            strExt = Convert.ToString(sqlReader["Extension"]);
                        }
                        else
                        {
                            strExt = "";
                        }

                        if (!sqlReader["SetNameID"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["SetNameID"]) != ""))
                        {
                            lngSetNameID = Convert.ToInt32(sqlReader["SetNameID"]);
                        }
                        else
                        {
                            lngSetNameID = 0;
                        }

                        // A missing DateStamp is replaced with the load time, not a backup time.
                        if (!sqlReader["DateStamp"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["DateStamp"]) != ""))
                        {
                            dtTimeStamp = Convert.ToDateTime(sqlReader["DateStamp"]);
                        }
                        else
                        {
                            dtTimeStamp = System.DateTime.Now;
                        }

                        if (!sqlReader["Attributes"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["Attributes"]) != ""))
                        {
                            // Attributes are stored encrypted. DecryptString is called only for
                            // non-empty values.
                            strAttrib = DecryptString(Convert.ToString(sqlReader["Attributes"]));
                        }
                        else
                        {
                            strAttrib = "";
                        }

                        // StoreMethod
                        if (!sqlReader["StoreMethod"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["StoreMethod"]) != ""))
                        {
                            // StoreMethod picks where the on-disk name comes from: 0 reads
                            // Filename plus the extension, and any other value reads StoreName.
                            lStoreMethod = Convert.ToInt16(sqlReader["StoreMethod"]);
                        }
                        else
                        {
                            lStoreMethod = 0;
                        }

                        // This is file or directory name on disk
                        if (lStoreMethod == 0)
                        {
                            // Files and folder (non-tarred) are stored in Filename
                            if (!sqlReader["Filename"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["Filename"]) != ""))
                            {
                                // The object is concatenated with the extension before conversion.
                                // For example Filename "C:\Data\report" with Extension "docx"
                                // gives "C:\Data\report.docx", and an empty extension still adds
                                // the dot.
                                strActualName = Convert.ToString(sqlReader["Filename"] + "." + strExt);
                            }
                            else
                            {
                                strActualName = "";
                            }
                        }
                        else
                        {
                            // Files and folders (tarred) are stored in StoreName
                            if (!sqlReader["StoreName"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["StoreName"]) != ""))
                            {
                                strActualName = Convert.ToString(sqlReader["StoreName"]);
                            }
                            else
                            {
                                strActualName = "";
                            }
                        }

                        if (!sqlReader["EncryptMethod"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["EncryptMethod"]) != ""))
                        {
                            lEncryptMethod = Convert.ToInt16(sqlReader["EncryptMethod"]);
                        }
                        else
                        {
                            lEncryptMethod = 0;
                        }

                        if (!sqlReader["SubFolder"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["SubFolder"]) != ""))
                        {
                            strSubFolder = Convert.ToString(sqlReader["SubFolder"]);
                        }
                        else
                        {
                            strSubFolder = "";
                        }

                        if (!sqlReader["OrigSize"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["OrigSize"]) != ""))
                        {
                            dTotalBytes = Convert.ToDouble(sqlReader["OrigSize"]);
                        }
                        else
                        {
                            dTotalBytes = 0;
                        }

                        if (!sqlReader["PrepSize"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["PrepSize"]) != ""))
                        {
                            dCompBytes = Convert.ToDouble(sqlReader["PrepSize"]);
                        }
                        else
                        {
                            dCompBytes = 0;
                        }

                        if (!sqlReader["Patch"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["Patch"]) != ""))
                        {
                            // Patch is parsed as a 32-bit integer before being widened into lComp.
                            lComp = Convert.ToInt32(sqlReader["Patch"]);
                        }
                        else
                        {
                            lComp = 0;
                        }

                        if (!sqlReader["Plugin"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["Plugin"]) != ""))
                        {
                            strPlugin = Convert.ToString(sqlReader["Plugin"]);
                        }
                        else
                        {
                            strPlugin = "";
                        }

                        // Dependent Folder
                        if (!sqlReader["DependentFolder"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["DependentFolder"]) != ""))
                        {
                            strDepFolder = Convert.ToString(sqlReader["DependentFolder"]);
                        }
                        else
                        {
                            strDepFolder = "";
                        }

                        // A DependentFolder of "Full" is treated the same as having no dependent
                        // folder.
                        if (strDepFolder == "Full")
                        {
                            strDepFolder = "";
                        }


                        // Prepareed refreeence filename
                        if (!sqlReader["FullPFolder"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["FullPFolder"]) != ""))
                        {
                            strFFolder = Convert.ToString(sqlReader["FullPFolder"]);
                        }
                        else
                        {
                            strFFolder = "";
                        }

                        // Patch Filename
                        if (!sqlReader["PatchName"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["PatchName"]) != ""))
                        {
                            // strPatchPath is declared outside the loop. It is rebuilt from the
                            // patch reference folder and PatchName when a name is present, and set
                            // to null otherwise, so no value carries over between rows.
                            strPatchname = Convert.ToString(sqlReader["PatchName"]);

                            if (strPatchname != null || strPatchname != "" || strPatchname != " ")
                            {
                                strPatchPath = AppendBS(getPatchRefPath()) + strPatchname;
                            }
                        }
                        else
                        {
                            strPatchPath = null;
                        }

                        bExists = false;
                        // File.Exists returns false, rather than throwing, for a path that cannot
                        // be checked. bPatchExists is therefore true only for a built path that is
                        // actually on disk.
                        if (strPatchPath != null && File.Exists(strPatchPath))
                        {
                            bExists = true;
                        }

                        // Across consecutive VMware rows, strMarkedVM keeps the File value of the
                        // row that started the run. strPlugin is made by replacing
                        // FileNameOnly(strMarkedVM) inside strMarkedVM with
                        // FileNameOnly(OrigName). A non-VMware row clears strMarkedVM at the else
                        // branch, so the next VMware row starts a new run.
                        if (!sqlReader["SetName"].Equals(DBNull.Value) && (Convert.ToString(sqlReader["SetName"]) == "VMware"))
                        {
                            if (strMarkedVM == "")
                            {
                                strMarkedVM = strFilename;
                                strPlugin = strMarkedVM.Replace(FileNameOnly(strMarkedVM), FileNameOnly(strOrigName));

                            }
                            else
                            {
                                // When the Plugin column already equals the marked VM value, the
                                // current run continues. Otherwise this row's File value becomes
                                // the new marked VM.
                                if (strPlugin == strMarkedVM)
                                {
                                    strPlugin = strMarkedVM.Replace(FileNameOnly(strMarkedVM), FileNameOnly(strOrigName));

                                }
                                else
                                {
                                    strMarkedVM = strFilename;
                                    strPlugin = strMarkedVM.Replace(FileNameOnly(strMarkedVM), FileNameOnly(strOrigName));
                                }

                            }


                            string strValue = "VMware - " + FileNameOnly(strMarkedVM).Replace(".vmx", "");
                            if (strPatchPath != null)
                                strPatchPath = strPatchPath.Replace("BitBackup", "VMBackup");
                            // For VMware rows, the PatchName given to cRestore ends up as the
                            // literal "VMBackup". bPatchExists was already computed from the
                            // earlier path.
                            strPatchPath = "VMBackup";

                            // colLpaths keeps each derived plugin path only once, in first-seen
                            // order.
                            if (colLpaths.Count > 0)
                            {
                                if (!colLpaths.Contains(strPlugin))
                                {
                                    colLpaths.Add(strPlugin);
                                }
                            }
                            else
                            {
                                colLpaths.Add(strPlugin);
                            }

                            // Both Manager fields are overwritten per VMware row. strVMFilePath
                            // ends with the last such row's OrigName, and bSIsVMBackup stays true
                            // for the rest of this load.
                            Manager.strVMFilePath = strOrigName;

                            Manager.bSIsVMBackup = true;
                        }
                        else
                        {
                            strMarkedVM = "";
                        }




                        // File is passed both as the file name and as a later argument. Path-ID,
                        // patch and dependent-folder details are set as properties after
                        // construction.
                        cRestoreFile = new cRestore(lngCatID, strFilename, strExt, strSubFolder, lngSetNameID, dtTimeStamp, strAttrib, strFilename, lStoreMethod, strActualName, lEncryptMethod, strPlugin, strOrigName, dTotalBytes, dCompBytes, lComp, "", false, "", nLpathID);
                        cRestoreFile.bPathID = bPathId; //Path ID
                        cRestoreFile.FullPFolder = strFFolder;
                        cRestoreFile.PatchName = strPatchPath;
                        cRestoreFile.bPatchExists = bExists;
                        cRestoreFile.DependentFolder = strDepFolder;

                        cRestoreList.Add(cRestoreFile);
                        i++;
                        // sMsg1 is a field, so the text chosen here is also used later by
                        // get_Marked_Count. After the third row the status reads, for example,
                        // "Restoring ... (3) file(s)".
                        if (bLoadCustom)
                        {
                            sMsg1 = GetIniFileString(langfile, "restore", "MsgLoading", "Restoring ...");
                        }
                        else
                        {
                            sMsg1 = "Restoring ...";
                        }
                        AddStatus(sMsg1 + " (" + i + ") file(s)");
                    }
                    // The reader is closed only after every row has been read. An exception inside
                    // the loop jumps straight to the catch.
                    sqlReader.Close();
                }
            }
            catch (Exception exp)
            {
                Manager.WriteLog("Error(get_Million_Data(SQL)) - " + exp.Message);
            }
        }

        /// <summary>
        /// Recreates vwGetMarkedCount, which returns the count and total OrigSize of marked catalog
        /// rows whose Plugin is empty or null. On SQL Server an existing view is found through
        /// sys.views and dropped first. For other database types DeleteQuery drops the old object
        /// and a saved query is created with CREATE PROC.
        /// </summary>
        private void check_View_Marked_Count()
        {
            DataTable objTable = new DataTable();
            try
            {
                string sQuery = "SELECT 1 FROM SYS.VIEWS WHERE [NAME] = 'vwGetMarkedCount'";
                bool bViewExists = false;
                if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    objTable = get_Data(sQuery);
                    if (objTable != null)
                    {
                        if (objTable.Rows.Count > 0)
                        {
                            sQuery = "DROP VIEW vwGetMarkedCount";
                            if (set_Data(sQuery) > 0)
                            {
                                Manager.WriteLog("View deleted successfully.");
                            }
                        }
                    }
                }

                if (!bViewExists)
                {
                    if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                    {
                        // SQL Server compares the Restore flag with 1, while the Access branch
                        // compares it with -1, the value Access stores for True in a Yes/No field.
                        sQuery = "SELECT Count(*) As Files, Sum(OrigSize) As Bytes  FROM [Catalog]  WHERE [Restore] = 1 AND ((PLUGIN = '') Or (PLUGIN IS NULL))";
                    }
                    else
                    {
                        sQuery = "SELECT Count(*) As Files, Sum(OrigSize) As Bytes  FROM [Catalog]  WHERE [Restore] = -1 AND ((PLUGIN = '') Or (PLUGIN IS NULL))";
                    }

                    if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                    {
                        sQuery = "CREATE VIEW vwGetMarkedCount" + " AS " + sQuery;
                    }
                    else
                    {
                        DeleteQuery("vwGetMarkedCount");
                        sQuery = "CREATE PROC vwGetMarkedCount" + " AS " + sQuery;
                    }
                    Manager.WriteLog("sQuery - " + sQuery);
                    // Success is logged only when set_Data returns a positive value. Other results
                    // pass silently.
                    if (set_Data(sQuery) > 0)
                    {
                        Manager.WriteLog("View created successfully.");
                    }
                }
                else
                {
                    Manager.WriteLog("View already exists.");
                }
            }
            catch (Exception exp)
            {
                Manager.WriteLog("Error(getMarked_Count) - " + exp.Message);
            }
        }

        /// <summary>
        /// Loads the marked totals from vwGetMarkedCount into lngFilesSelected and dblBytesSelected
        /// and shows them. Both totals are zeroed first, so a failed query or an empty result
        /// leaves 0 rather than stale values.
        /// </summary>
        private void get_Marked_Count()
        {
            DataTable objTable = new DataTable();
            lngFilesSelected = 0;
            dblBytesSelected = 0;
            try
            {
                string sQuery = "SELECT * FROM vwGetMarkedCount ";
                Manager.WriteLog("sQuery - " + sQuery);
                objTable = get_Data(sQuery);
                if (objTable != null)
                {
                    if (objTable.Rows.Count > 0)
                    {
                        // SUM over no matching rows yields NULL, which converts to an empty string
                        // and leaves the total at 0.
                        string strValue = Convert.ToString(objTable.Rows[0]["Files"]);

                        if (!string.IsNullOrEmpty(strValue))
                        {
                            lngFilesSelected = Convert.ToInt64(strValue);
                        }

                        strValue = Convert.ToString(objTable.Rows[0]["Bytes"]);
                        if (!string.IsNullOrEmpty(strValue))
                        {
                            dblBytesSelected = Convert.ToInt64(strValue);
                        }

                        // For example, 12 marked files sets the label to "12 File(s).", and the
                        // byte label shows the total as formatted by Manager.FileSize.
                        Manager.WriteLog("Files - (" + lngFilesSelected + ", " + Manager.FileSize(dblBytesSelected) + ")");
                        lblFilesSelected.Text = lngFilesSelected.ToString() + " File(s).";
                        lblBytesSelected.Text = Manager.FileSize(dblBytesSelected);

                        // The four labels become visible only when the view returned a row.
                        lblFilesSelected.Visible = true;
                        lblBytesSelected.Visible = true;
                        lblDFilesSelected.Visible = true;
                        lblDBytesSelected.Visible = true;
                        // The status prefers the number of entries already loaded into
                        // cRestoreList, and uses the database count when that list is empty or
                        // null.
                        if (cRestoreList != null)
                        {
                            if (cRestoreList.FileCount != 0)
                            {
                                AddStatus(sMsg1 + cRestoreList.FileCount.ToString() + sMsg2);
                            }
                            else
                            {
                                AddStatus(sMsg1 + lngFilesSelected + sMsg2);
                            }
                        }
                        else
                        {
                            AddStatus(sMsg1 + lngFilesSelected + sMsg2);
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                Manager.WriteLog("Error(getMarked_Count) - " + exp.Message);
            }
        }

        /// <summary>
        /// Each added name resets the selection to the first item, whichever name was just added.
        /// </summary>
        public void AddBackupset(string strBackupset)
        {
            cmbBackupset.Items.Add(strBackupset);
            cmbBackupset.SelectedIndex = 0;
        }

        /// <summary>
        /// Sets the Restore flag to -1 (mark) or 0 (unmark) on vw_Full_Catalog rows whose Filename
        /// or long-path name starts with the given folder, within the current set when lngSetID is
        /// positive.
        /// </summary>
        private void MarkFilesForRestore_bkup(String sPath, bool sStatus)
        {
            string sQuery = "";
            string sWhereStr = "";
            try
            {
                Manager.WriteLog("Calling MarkFilesForRestore_bkup()..");

                if (sPath.StartsWith("Data Files\\"))
                {
                    // Replace removes every occurrence of "Data Files\", not only the leading one.
                    sPath = sPath.Replace("Data Files\\", "");
                }

                // The trailing backslash keeps "C:\Dir" from also matching "C:\Directory2".
                if (!sPath.EndsWith("\\"))
                    sPath = sPath + "\\";

                // Single quotes are doubled for the SQL literal. For example "C:\Q'1\" becomes
                // "C:\Q''1\" inside LIKE 'C:\Q''1\%'.
                string sSqlPath = sPath.Replace("'", "''");

                if (lngSetID > 0)
                {
                    sWhereStr = " AND SetNameID = " + lngSetID;
                }

                if (!string.IsNullOrEmpty(sPath))
                {
                    if (sStatus == true)
                    {
                        // With chkLatest checked, only the highest CatID per Filename among the
                        // matches is changed. For example, versions with CatIDs 10, 14 and 21
                        // leave only 21 updated.
                        if (!chkLatest.Checked)
                        {
                            sQuery = "UPDATE vw_Full_Catalog SET [RESTORE] = -1 WHERE ([FILENAME] LIKE '" + sSqlPath + "%'  OR LPFilename LIKE '" + sSqlPath + "%') " + sWhereStr;
                        }
                        else
                        {
                            sQuery = "UPDATE vw_Full_Catalog SET [RESTORE] = -1 WHERE CatID IN (SELECT Max(CatID) as CatID FROM vw_Full_Catalog WHERE ([FILENAME] LIKE '" + sSqlPath + "%' OR LPFilename LIKE '" + sSqlPath + "%') " + sWhereStr + " GROUP BY [FILENAME])";
                        }
                    }
                    else
                    {
                        if (!chkLatest.Checked)
                        {
                            sQuery = "UPDATE vw_Full_Catalog SET [RESTORE] = 0 WHERE ([FILENAME] LIKE '" + sSqlPath + "%' OR LPFilename LIKE '" + sSqlPath + "%') " + sWhereStr;
                        }
                        else
                        {
                            sQuery = "UPDATE vw_Full_Catalog SET [RESTORE] = 0 WHERE CatID IN (SELECT Max(CatID) as CatID FROM vw_Full_Catalog WHERE ([FILENAME] LIKE '" + sSqlPath + "%' OR LPFilename LIKE '" + sSqlPath + "%') " + sWhereStr + " GROUP BY [FILENAME])";
                        }
                    }


                    // During a resumed restore the query is built but not executed, so the
                    // existing marks are kept.
                    if (Manager.ResumeRestore == false)
                    {
                        if (set_Data(sQuery) > 0)
                        {
                            Manager.WriteLog("Files marked - " + sPath);
                        }
                    }
                }


            }
            catch (Exception exp)
            {
                Manager.WriteLog("Error(MarkFilesForRestore) - " + exp.Message);
            }
        }

        /// <summary>
        /// Uses the same path handling as MarkFilesForRestore_bkup, but updates [CATALOG] directly
        /// and matches on Filename only. The latest-only form still takes its IDs from
        /// vw_Full_Catalog, so that view must exist.
        /// </summary>
        private void MarkFilesForRestore_OLD(String sPath, bool sStatus)
        {
            string sQuery = "";
            string sWhereStr = "";
            try
            {
                Manager.WriteLog("Calling MarkFilesForRestore_OLD()..");

                if (sPath.StartsWith("Data Files\\"))
                {
                    sPath = sPath.Replace("Data Files\\", "");
                }

                if (!sPath.EndsWith("\\"))
                    sPath = sPath + "\\";

                string sSqlPath = sPath.Replace("'", "''");

                if (lngSetID > 0)
                {
                    sWhereStr = " AND SetNameID = " + lngSetID;
                }

                if (!string.IsNullOrEmpty(sPath))
                {
                    if (sStatus == true)
                    {
                        if (!chkLatest.Checked)
                        {
                            sQuery = "UPDATE [CATALOG] SET [RESTORE] = -1 WHERE [FILENAME] LIKE '" + sSqlPath + "%'" + sWhereStr;
                        }
                        else
                        {
                            sQuery = "UPDATE [CATALOG] SET [RESTORE] = -1 WHERE [ID] IN (SELECT Max(CatID) as CatID FROM vw_Full_Catalog WHERE [FILENAME] LIKE '" + sSqlPath + "%'" + sWhereStr + " GROUP BY [FILENAME])"; 
                        }
                    }
                    else
                    {
                        if (!chkLatest.Checked)
                        {
                            sQuery = "UPDATE [CATALOG] SET [RESTORE] = 0 WHERE [FILENAME] LIKE '" + sSqlPath + "%'" + sWhereStr;
                        }
                        else
                        {
                            sQuery = "UPDATE [CATALOG] SET [RESTORE] = 0 WHERE [ID] IN (SELECT Max(CatID) as CatID FROM vw_Full_Catalog WHERE [FILENAME] LIKE '" + sSqlPath + "%'" + sWhereStr + " GROUP BY [FILENAME])"; 
                        }
                    }

                    if (set_Data(sQuery) > 0)
                    {
                        Manager.WriteLog("Files marked - " + sPath);
                    }
                }


            }
            catch (Exception exp)
            {
                Manager.WriteLog("Error(MarkFilesForRestore) - " + exp.Message);
            }
        }

        /// <summary>
        /// Clears the Restore flag on every plugin-free catalog row in all sets. These are the rows
        /// vwGetMarkedCount counts. Rows with a Plugin value keep their flags.
        /// </summary>
        private void Reset_Marked_Files()
        {
            try
            {
                Manager.WriteLog("Reset_Marked_Files()...");
                string sQuery = "UPDATE [CATALOG] SET [RESTORE] = 0 WHERE ((PLUGIN = '') Or (PLUGIN IS NULL))";

                if (set_Data(sQuery) > 0)
                {
                    Manager.WriteLog("Marked files reset successfully.");
                }

            }
            catch (Exception exp)
            {
                Manager.WriteLog("Error(Reset_Marked_Files) - " + exp.Message);
            }
        }

        /// <summary>
        /// The argument is an object name, to which "DROP VIEW " is prefixed. The command runs on a
        /// new connection: OleDb for MDB, SqlClient for MSSQL, and nothing for any other type.
        /// Errors from the drop, such as the object not existing, are caught and not logged, so
        /// callers can call this before every create.
        /// </summary>
        private void DeleteQuery(string sQuery)
        {
            try
            {
                Manager.WriteLog("CALLING DeleteQuery()...");
                sQuery = "DROP VIEW " + sQuery;
                Manager.WriteLog("QUERY - " + sQuery);
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection olConn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand sqlCommand = new OleDbCommand(sQuery, olConn);
                            olConn.Open();

                            sqlCommand.ExecuteNonQuery();
                            olConn.Close();

                            sqlCommand = null;

                        }
                    }
                    catch (Exception) { }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    SqlCommand sqlCommand = new SqlCommand();

                    try
                    {
                        using (SqlConnection sqConn = new SqlConnection(_ConnString))
                        {
                            sqlCommand = new SqlCommand(sQuery, sqConn);
                            sqConn.Open();
                            sqlCommand.ExecuteNonQuery();
                            sqConn.Close();
                            sqlCommand = null;
                        }
                    }
                    catch (Exception) { }
                }
            }
            catch (Exception exp)
            {
                Manager.WriteLog("Error in DeleteQuery() - " + exp.Message);
            }
        }

        /// <summary>
        /// Drops and recreates the named object with sQuery as its body. On SQL Server the drop
        /// runs only if sys.views lists the name. For MDB, DeleteQuery drops it and CREATE PROC
        /// saves a query. Every other type uses CREATE VIEW. The name is placed straight into the
        /// SQL text.
        /// </summary>
        private void CheckViewExists(string sQuery, string sViewname)
        {
            DataTable objTable = new DataTable();
            string sCmdString = "";
            try
            {
                if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    sCmdString = "SELECT 1 FROM SYS.VIEWS WHERE [NAME] = '" + sViewname + "'";
                    objTable = get_Data(sCmdString);
                    if (objTable != null)
                    {
                        if (objTable.Rows.Count > 0)
                        {
                            sCmdString = "DROP VIEW " + sViewname;
                            if (set_Data(sCmdString) > 0)
                            {
                                Manager.WriteLog("View deleted successfully.");
                            }
                        }
                    }
                }

                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    DeleteQuery(sViewname);
                    sCmdString = "CREATE PROC " + sViewname + " AS " + sQuery;
                }
                else
                {
                    sCmdString = "CREATE VIEW " + sViewname + " AS " + sQuery;
                }

                if (set_Data(sCmdString) > 0)
                {
                    Manager.WriteLog("View created successfully.");
                }
            }
            catch (Exception exp)
            {
                Manager.WriteLog("Excp(CheckViewExists) - " + exp.Message);
            }
        }

        /// <summary>
        /// Builds the vw_Full_Catalog text, which joins Catalog to LongPaths256 on set, extension
        /// and LPathID to produce LPFilename. The SQL Server form replaces Filename with the
        /// long-path name when the join matches, and returns 0 for a null LPathID.
        /// </summary>
        private void AddView_FullCatalog_Old()
        {
            string sQuery = "";
            string sViewname = "";
            try
            {
                sViewname = "vw_Full_Catalog";

                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    //This will be MS-Access connection
                    sQuery = " " +
                            "SELECT [ID] AS CatID, DATESTAMP, C.SetNameID, [Restore], BackupLocation, C.LPathID, " +
                            " [Filename], (SourceFolder + '\\' + SourceFile) AS LPFilename, C.FileIndex " +
                            " FROM [Catalog] C " +
                            " LEFT JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.Extension = C.Extension AND C.LPathID = L.LPathID ";
                }
                else
                {
                    //This will be SQL-Server connection
                    sQuery = " " +
                            "SELECT [ID] AS CatID, DATESTAMP, C.SetNameID, [Restore], BackupLocation, ISNULL(C.LPathID, 0) AS LPathID, " +
                            " [Filename] = CASE WHEN C.LPathID = LP.LPathID and C.Extension = LP.Extension and C.SetNameID = LP.SetNameID Then (SourceFolder + '\\' + SourceFile) ELSE [Filename] END, " +
                            " (SourceFolder + '\\' + SourceFile) AS LPFilename, C.FileIndex " +
                            " FROM [Catalog] C " +
                            " Left Outer Join LongPaths256 LP ON C.LPathID = LP.LPathID and C.Extension = LP.Extension and C.SetNameID = LP.SetNameID ";
                }

                // The Contains check is case-sensitive. For example, an empty sWhereClause gives
                // "... WHERE " + sPlugInCheck, while " WHERE SetNameID = 3" gives "... WHERE
                // SetNameID = 3 AND " + sPlugInCheck.
                if (!sWhereClause.Contains("WHERE"))
                {
                    sQuery = sQuery + sWhereClause + " WHERE " + sPlugInCheck;
                }
                else
                {
                    sQuery = sQuery + sWhereClause + " AND " + sPlugInCheck;
                }

                CheckViewExists(sQuery, sViewname);

            }
            catch (Exception exp)
            {
                Manager.WriteLog("Excp(AddView_FullCatalog) - " + exp.Message);
            }
        }

        /// <summary>
        /// Builds vw_Full_Catalog_Latest on top of vw_Full_Catalog, so that view must exist first.
        /// sPath is a filter expression placed after WHERE, not a folder path. This method also
        /// sets the shared sGroupByClause field.
        /// </summary>
        private void AddView_FullCatalogLatest(string sPath)
        {
            string sQuery = "";
            string sViewname = "";
            string sLatestWhereCluase = "";

            try
            {
                sViewname = "vw_Full_Catalog_Latest";

                if (chkLatest.Checked)
                {
                    // Get the latest file based on distinct filenames
                    if (Manager.DBType == Manager.eDataBaseType.MDB)
                    {
                        // This will be MS-Access connection
                        sQuery = "SELECT MAX(CatID) AS CatID, MAX(DATESTAMP) AS DATESTAMP, Mid([Filename], FileIndex + 2) AS FILES "
                                   + " FROM vw_Full_Catalog ";
                        // The Access form groups by the text from FileIndex + 2 onward, while the
                        // SQL Server form groups by the full Filename.
                        sGroupByClause = " GROUP BY Mid([Filename], FileIndex + 2) ";
                    }
                    else
                    {
                        // This will be SQL-Server connection
                        sQuery = "SELECT MAX(CatID) AS CatID, MAX(DATESTAMP) AS DATESTAMP," +
                                 " (RIGHT([Filename], CHARINDEX('\\', REVERSE([Filename])) - 1)) AS FILES  FROM vw_Full_Catalog ";
                        // RIGHT/CHARINDEX/REVERSE returns the text after the last backslash. For
                        // "C:\Data\a.txt" the reversed string has its first backslash at position
                        // 6, so the 5 rightmost characters "a.txt" are returned. A Filename
                        // without any backslash produces a negative length.
                        sGroupByClause = " GROUP BY [Filename] ";
                    }
                }
                else
                {
                    if (Manager.DBType == Manager.eDataBaseType.MDB)
                    {
                        //This will be MS-Access connection
                        sQuery = "SELECT CatID, DATESTAMP, Mid([Filename], FileIndex + 2) AS FILES "
                                   + " FROM vw_Full_Catalog ";
                    }
                    else
                    {

                        //This will be SQL-Server connection
                        sQuery = "SELECT CatID, DATESTAMP, (RIGHT([Filename], CHARINDEX('\\', REVERSE([Filename])) - 1)) AS FILES "
                                   + " FROM vw_Full_Catalog";
                    }
                    // No grouping for DAYS
                    sGroupByClause = "";
                }

                // A filter containing '*' is passed through ConcatenateMultiDrives first. The
                // WHERE text comes before the GROUP BY text when the two are joined.
                if (lngSetID > 0)
                {
                    sLatestWhereCluase = sPath.Contains('*') ? " WHERE [SetNameID] = " + lngSetID + " AND " + ConcatenateMultiDrives(sPath) : " WHERE [SetNameID] = " + lngSetID + " AND " + sPath;
                }
                else
                {
                    sLatestWhereCluase = sPath.Contains('*') ? " WHERE " + ConcatenateMultiDrives(sPath) : " WHERE " + sPath;
                }

                sQuery = sQuery + sLatestWhereCluase + sGroupByClause;
                CheckViewExists(sQuery, sViewname);

            }
            catch (Exception exp)
            {
                Manager.WriteLog("Excp(AddView_FullCatalogLatest) - " + exp.Message);
            }
        }

        /// <summary>
        /// Redefines FULLCATALOG with ALTER VIEW in SQL Server syntax, so the view must already
        /// exist. It exposes every column name get_Million_Data reads. OrigName is the long-path
        /// name when LPathID is positive and extension and set match, and Filename otherwise. The
        /// inner join to SetNames drops catalog rows that have no matching set.
        /// </summary>
        private void Update_View_FullCatalog_SQL()
        {
            string sQuery = "";
            string sViewname = "";
            try
            {
                sViewname = "FULLCATALOG";
                sQuery = " " +
                        "SELECT Catalog.[ID], Catalog.DateStamp, Catalog.SetNameID, Catalog.Extension, Catalog.[File], Catalog.[Restore], Catalog.[Status], " +
                        " Catalog.Attributes, Catalog.[Filename], Catalog.StoreMethod, Catalog.StoreName, Catalog.LongPathID, Catalog.OrigSize, Catalog.PrepSize, " +
                        " Catalog.TrfResult, Catalog.PrepResult, Catalog.Patch, Catalog.FullPFolder, '' AS LongPath, " +
                        " CASE WHEN Catalog.LPathID > 0 AND Catalog.Extension = L.Extension AND Catalog.SetNameID = L.SetNameID THEN " +
                        " (L.SourceFolder + '\\' + L.SourceFile) ELSE Catalog.Filename END AS OrigName, Catalog.SubFolder, Catalog.EncryptMethod, Catalog.Plugin, " +
                        " Catalog.ModifiedDate, Catalog.PatchName, Catalog.DependentFolder, Catalog.BackupLocation, Catalog.LPathID, Catalog.[Delete], " +
                        " Catalog.[FileIndex], SetNames.[Name] AS SetName " +
                        " FROM SetNames INNER JOIN (LongPaths256 L RIGHT JOIN [Catalog] ON L.LPathID = Catalog.LPathID) ON SetNames.ID = Catalog.SetNameID ";

                sQuery = "ALTER VIEW " + sViewname + " AS " + sQuery;

                if (set_Data(sQuery) > 0)
                {
                    Manager.WriteLog("View updated successfully.");
                }
            }
            catch (Exception exp)
            {
                Manager.WriteLog("Excp(Update_View_FullCatalog_SQL) - " + exp.Message);
            }
        }
    }
}
