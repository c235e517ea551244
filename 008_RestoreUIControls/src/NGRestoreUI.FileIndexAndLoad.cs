/*
 * Maintains the Catalog table's FileIndex column, which holds the zero-based position of the last
 * backslash in each stored file name. It fills the column in one of three ways: a row-by-row
 * client pass, a batched adapter update, or a single SQL Server statement. It also builds the
 * connection string from Manager settings, reads the temp path and the NTFS permission rows,
 * collects long-path folders, and turns a data reader's catalog rows into cRestore objects. Shared
 * fields such as _ConnString, lngFileIndexCatID, dtFolders and dtNTFSPermission carry state
 * between calls. InitiateConnection must set _ConnString before the methods that open their own
 * connections can work. Errors are logged and swallowed, so callers get zero, empty or partly
 * filled results rather than exceptions.
 */
using System;
using System.IO;
using System.Data;
using System.Text;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Collections;
using System.Windows.Forms;
using System.Diagnostics;
using RBSysLibNet82;
using Microsoft.Win32;
using System.Threading;
using System.ComponentModel;
using System.Drawing.Imaging;


namespace Restore.UIControls
{
    public partial class NGRestoreUI : UserControl
    {
        /// <summary>
        /// Sets one column to the same value in every row of the table, because the statement has
        /// no WHERE clause, and returns the number of affected rows. It returns 0 on any failure
        /// and also when the DB type is neither MDB nor MSSQL, since num is never assigned in that
        /// case.
        /// </summary>
        private int UpdateFieldsWithDefault(string TableName, string FieldName, string Value)
        {
            int num = 0;
            string sQ = null;

            try
            {
                // Identifiers are bracket-quoted with any "]" doubled, so a column named "a]b"
                // becomes "[a]]b]". A null name becomes "[]". The value itself travels as a
                // parameter rather than being spliced into the SQL.
                sQ = "UPDATE [" + (TableName ?? "").Replace("]", "]]") + "] SET [" + (FieldName ?? "").Replace("]", "]]") + "] = @Value";
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    //MS Access
                    try
                    {
                        using (OleDbConnection Connection = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand Cmd = new OleDbCommand(sQ, Connection);
                            // OLE DB binds parameters by position, so the single added parameter
                            // fills the only placeholder in the statement. A null Value is written
                            // as an empty string.
                            Cmd.Parameters.AddWithValue("@Value", Value ?? "");
                            Connection.Open();
                            num = Cmd.ExecuteNonQuery();
                            Connection.Close();
                            Cmd = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(UpdateFieldsWithDefault) - " + ex.Message);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection Conn = new SqlConnection(_ConnString))
                        {
                            SqlCommand Cmd = new SqlCommand(sQ, Conn);
                            Cmd.Parameters.AddWithValue("@Value", Value ?? "");
                            // A timeout of 0 removes the time limit, so a whole-table update on a
                            // large table is not cut off.
                            Cmd.CommandTimeout = 0;
                            Conn.Open();
                            num = Cmd.ExecuteNonQuery();
                            Conn.Close();
                            Cmd = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(UpdateFieldsWithDefault) - " + ex.Message);
                    }
                }
            }
            catch (Exception)
            {
            }
            return num;
        }

        /// <summary>
        /// Client-side FileIndex pass. For every catalog row that has no long-path ID, has an unset
        /// or -2 index and has an ID above lngFileIndexCatID, it stores the position of the last
        /// "\" in the name. If the name has no "\", it stores the position of the last ":."
        /// instead. Each row is written with its own set_Data call.
        /// </summary>
        private void update_FileIndex()
        {
            DataTable dt = new DataTable();
            int iLPath;
            int iFileIndex = 0;
            string sFileName, sValidate;
            string sPartialFileName = string.Empty;

            try
            {
                // The -2 value is what Update_FileIndex_BackEnd writes for names without a
                // backslash, so those rows get another try here with the ":." separator. The ID
                // filter skips rows at or below the resume point left by Update_FileIndex_MDB.
                sValidate = "SELECT [ID], [Filename] FROM [Catalog] WHERE ([FileIndex] IS Null or [FileIndex]= 0 OR [FileIndex]= -2) AND (LPathID IS NULL OR LPathID = 0) AND ([FileName] IS NOT NULL or [FileName]<> '') AND  [ID] > " + lngFileIndexCatID;
                dt = get_Data(sValidate);

                if (dt != null && dt.Rows.Count > 0)
                {
                    for (int iCount = 0; iCount < dt.Rows.Count; iCount++)
                    {
                        // Pumps the message loop so the control stays responsive while a long list
                        // is processed.
                        Application.DoEvents();
                        // The per-row values are reset so a row that throws part-way cannot carry
                        // the previous row's index into the next update.
                        sPartialFileName = "";
                        iFileIndex = 0;
                        iLPath = 0;
                        try
                        {
                            sPartialFileName = Convert.ToString(dt.Rows[iCount]["FileName"]);
                            if (!string.IsNullOrEmpty(sPartialFileName))
                            {

                                if (sPartialFileName.Contains("\\"))
                                {
                                    // For "C:\Dir\a.txt" this gives 6.
                                    iLPath = sPartialFileName.LastIndexOf("\\");
                                }
                                else if (sPartialFileName.Contains(":."))
                                {
                                    // Only names without any backslash reach this branch; for
                                    // "X:.a" it gives 1.
                                    iLPath = sPartialFileName.LastIndexOf(":.");
                                }

                                // A null ID becomes 0, and the check below then skips the update.
                                iFileIndex = Convert.ToInt32(dt.Rows[iCount]["ID"] == DBNull.Value ? 0 : Convert.ToInt32(dt.Rows[iCount]["ID"]));
                                // A separator at position 0 gives 0, just like a name with neither
                                // separator, so such rows keep their old FileIndex.
                                if (iFileIndex > 0 && iLPath > 0)
                                {
                                    sFileName = "UPDATE [CATALOG] SET [FileIndex] = " + iLPath + " WHERE [ID] = " + iFileIndex;
                                    set_Data(sFileName);
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // A failing row is only logged, and the loop moves on to the next row.
                            Manager.WriteLog("Excp(add_FileIndex) - " + ex.Message);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(add_FileIndex) - " + ex.Message);
            }
        }

        /// <summary>
        /// Server-side form of the same index for SQL Server, done in one statement. For
        /// "C:\Dir\a.txt", REVERSE gives "txt.a\riD\:C" and the first "\" is at 6. The length 12
        /// minus 6 gives 6. That equals the zero-based LastIndexOf result the client-side methods
        /// write. A name without "\" gets -2.
        /// </summary>
        private void Update_FileIndex_BackEnd()
        {
            string squery = ""; ;
            try
            {
                // Appending '.' before LEN and subtracting 1 counts trailing spaces, which LEN
                // alone drops, so the length matches the client-side string length. Rows already
                // at -2 are recomputed on each run.
                squery = "UPDATE [Catalog]  SET FileIndex = (CASE WHEN CHARINDEX('\\',REVERSE([Filename])) = 0 THEN -2 ELSE (LEN([Filename] + '.') - 1 - CHARINDEX('\\',REVERSE([Filename]))) END)  WHERE (LPathID IS NULL OR LPathID = 0) AND ([FileName] IS NOT NULL) AND (FileIndex IS NULL OR FileIndex = 0 OR [FileIndex]= -2) ";
                int i = set_Data(squery);
                // set_Data's return value is logged as the count of rows changed by the single
                // statement.
                Manager.WriteLog("Records affected - " + i);
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(Update_FileIndex_BackEnd) - " + ex.Message);
            }
        }

        /// <summary>
        /// Batched OLE DB pass. It loads up to 200000 unindexed rows above lngFileIndexCatID into a
        /// DataSet, sets FileIndex in memory, and sends the changed rows back through a
        /// command-builder UPDATE. Repeated calls move through the table by raising
        /// lngFileIndexCatID. An empty result sets it back to 0.
        /// </summary>
        private void Update_FileIndex_MDB()
        {
            Stopwatch sw = new Stopwatch();
            DataSet myDataset = new DataSet();
            try
            {
                sw.Start();
                // Unlike update_FileIndex, this query does not pick up rows marked -2.
                String myquery = "SELECT Top 200000 [ID], [Filename], [FileIndex] FROM [Catalog] WHERE ([FileIndex] IS Null or [FileIndex]= 0) AND (LPathID IS NULL OR LPathID = 0) AND [ID] > " + lngFileIndexCatID;
                Manager.WriteLog("Calling(Update_FileIndex_MDB) - " + myquery);

                OleDbConnection myConnection = new OleDbConnection();
                myConnection.ConnectionString = _ConnString;
                myConnection.Open();
                OleDbCommand myCommand = new OleDbCommand(myquery, myConnection);
                // No command time limit, because filling a large batch can take long.
                myCommand.CommandTimeout = 0;

                OleDbDataAdapter myDataAdapter = new OleDbDataAdapter(myCommand);


                Manager.WriteLog("Phase - 1 => " + lngFileIndexCatID);

                try
                {
                    Application.DoEvents();
                    // The table name "Catlog" must match the name used in the Update call below.
                    // Because the DataSet starts empty, this table is also Tables[0].
                    myDataAdapter.Fill(myDataset, "Catlog");
                }
                catch (Exception ex)
                {
                    // The rethrown exception goes to the outer catch, which logs it and skips all
                    // later phases.
                    throw ex;
                }

                Manager.WriteLog("Phase - 2");
                string sfile = "";
                {
                    int iLPath = 0;
                    if (myDataset != null && myDataset.Tables[0].Rows.Count > 0)
                    {
                        for (int i = 0; i < myDataset.Tables[0].Rows.Count; i++)
                        {
                            Application.DoEvents();
                            sfile = Convert.ToString(myDataset.Tables[0].Rows[i]["FileName"]);
                            if (!string.IsNullOrEmpty(sfile) && sfile.Contains("\\"))
                            {
                                try
                                {
                                    // The resume point moves to the ID of the last row returned,
                                    // but only when that row's name contains a backslash, because
                                    // this check sits inside that condition.
                                    if (i == myDataset.Tables[0].Rows.Count - 1)
                                    {
                                        lngFileIndexCatID = Convert.ToInt32(myDataset.Tables[0].Rows[i]["ID"]);
                                    }

                                    iLPath = sfile.LastIndexOf("\\");
                                    iLPath = int.Parse(iLPath.ToString());
                                    // A backslash at position 0 leaves the row unchanged, so the
                                    // adapter does not send it.
                                    if (iLPath > 0)
                                    {
                                        myDataset.Tables[0].Rows[i]["FileIndex"] = iLPath.ToString();
                                    }
                                }
                                catch
                                {
                                }
                            }
                        }

                        Manager.WriteLog("Phase - 3");
                        // The command builder derives the UPDATE from the SELECT's schema, which
                        // includes ID so each row can be matched. The quote prefix and suffix wrap
                        // each identifier in brackets.
                        OleDbCommandBuilder myCommandBuilder = new OleDbCommandBuilder(myDataAdapter);
                        myCommandBuilder.QuotePrefix = " [";
                        myCommandBuilder.QuoteSuffix = "] ";
                        myDataAdapter.UpdateCommand = myCommandBuilder.GetUpdateCommand();
                        // Only rows modified in the loop above are written back.
                        myDataAdapter.Update(myDataset, "Catlog");
                    }
                    else
                    {
                        // With nothing left to index, the resume point goes back to 0 so the next
                        // pass starts from the beginning of the table.
                        lngFileIndexCatID = 0;
                    }

                    sw.Stop();
                    // Elapsed milliseconds are shown as seconds with one decimal; 2500 ms is
                    // logged as "2.5 seconds".
                    Manager.WriteLog("Phase - 4 => " + string.Format("{0:0.0} seconds", sw.ElapsedMilliseconds / 1000.0));
                    myConnection.Close();
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(Update_FileIndex_MDB) - " + ex.Message);
            }
        }

        /// <summary>
        /// Sets FileIndex back to 0 for negative values, for the value 3, and for rows with the
        /// listed PlugIn value. The indexing passes select rows whose index is 0, so these rows
        /// become eligible to be recomputed.
        /// </summary>
        private void FileIndex_Reset()
        {
            string squery;

            try
            {
                AddStatus("Updating FileIndex...");
                Application.DoEvents();

                squery = "UPDATE [Catalog] SET FileIndex = 0 WHERE ((FileIndex < 0) OR (FileIndex = 3) OR (PlugIn = 'Exchange Server')) ";
                int i = set_Data(squery);
                Manager.WriteLog("FIR - Records affected - " + i);
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(FileIndex_Reset) - " + ex.Message);
            }
        }

        /// <summary>
        /// Appends the distinct source folders of long-path entries to dtFolders. The folders can
        /// be limited to one set and, when resume-restore is on, to entries whose catalog rows have
        /// RESTORE set to 1 or -1. dtLPFolder is replaced on each call, but dtFolders is only added
        /// to here.
        /// </summary>
        private void get_LongPathFolders(long lngSetNameID)
        {
            String sfile = string.Empty;
            string finalchar = string.Empty;
            try
            {
                string squery = "";
                Manager.WriteLog("Calling get_LongPathFolders()..");
                if (lngSetNameID > 0)
                {
                    squery = "Select DISTINCT [SourceFolder] as [FolderName] From [LongPaths256] where [SetnameID]= " + lngSetNameID + "";
                }
                else
                {
                    squery = "Select DISTINCT [SourceFolder] as [FolderName] From [LongPaths256]";
                }

                if (Manager.ENH_ResumeRestore)
                {
                    // The filter is joined with AND when the set filter already added a WHERE
                    // clause, and starts its own WHERE otherwise.
                    squery += (lngSetNameID > 0 ? " AND" : " WHERE") + " [LPathID] IN (SELECT LPathID FROM [CATALOG] WHERE (([RESTORE] = 1) OR ([RESTORE] = -1)))";
                }

                Manager.WriteLog("sQuery - " + squery);
                dtLPFolder = get_Data(squery);



                if (dtLPFolder != null && dtLPFolder.Rows.Count > 0)
                {
                    Manager.WriteLog("LPFolders count - " + dtLPFolder.Rows.Count.ToString());
                    for (int i = 0; i < dtLPFolder.Rows.Count; i++)
                    {
                        // A null folder name makes this cast throw. The outer catch then logs the
                        // error and ends the loop, keeping the folders added so far.
                        sfile = (string)dtLPFolder.Rows[i]["FolderName"];
                        if (!string.IsNullOrEmpty(sfile))
                        {
                            // One trailing backslash is removed, so "D:\Data\" is stored as
                            // "D:\Data". "D:\Data" is stored as it is.
                            finalchar = sfile.Substring(sfile.Length - 1);
                            if (!string.IsNullOrEmpty(finalchar) && finalchar.Contains("\\"))
                            {
                                sfile = sfile.Substring(0, sfile.Length - 1);
                                dtFolders.Rows.Add(new object[] { sfile });
                            }
                            else
                            {
                                dtFolders.Rows.Add(new object[] { dtLPFolder.Rows[i]["FolderName"] });
                            }
                        }
                    }

                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(get_LongPathFolders) - " + ex.Message);
            }
        }

        /// <summary>
        /// Turns a "*"-separated list of path prefixes into one OR condition on Filename. For
        /// "C:*D:" it returns "([Filename] Like 'C:\%'OR[Filename] Like 'D:\%')". Single quotes in
        /// each prefix are doubled. A null sPath throws in the Split call, before the try block.
        /// </summary>
        private string ConcatenateMultiDrives(string sPath)
        {
            Manager.WriteLog("Calling ConcatenateMultiDrives(return string)...", 3);
            StringBuilder oStringBuilder = new StringBuilder("");
            String tempSql = String.Empty;
            string[] arrsPath = sPath.Split('*');
            try
            {
                for (int i = 0; i < arrsPath.Length; i++)
                {
                    try
                    {
                        sPath = "[Filename] Like";
                        sPath = sPath + " '" + arrsPath[i].Replace("'", "''") + "\\%'OR";
                        oStringBuilder.Append(sPath);

                    }
                    catch (Exception)
                    {
                    }
                }
                tempSql = oStringBuilder.ToString();
                // The last "OR" is always the trailing one appended after the final prefix, so
                // cutting there removes it even when a prefix contains "OR". Any failure returns
                // an empty string.
                int dotPos = tempSql.LastIndexOf("OR");
                tempSql = "(" + tempSql.Substring(0, dotPos) + ")";
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in  ConcatenateMultiDrives(return string)" + ex.Message, 3);
            }
            return tempSql;
        }

        /// <summary>
        /// Recursively sets every node at every depth to the given checked state and collapses each
        /// node. Exceptions stop the walk silently, which can leave the tree partly updated.
        /// </summary>
        private void CheckUncheckTreeNode(TreeNodeCollection trNodeCollection, bool isCheck)
        {
            try
            {
                foreach (TreeNode node in trNodeCollection)
                {
                    node.Checked = isCheck;
                    if (node != null && node.Nodes.Count > 0)
                    {
                        CheckUncheckTreeNode(node.Nodes, isCheck);
                    }
                    node.Collapse();
                }
            }
            catch { }
        }

        /// <summary>
        /// Runs on the BackgroundWorker thread. The worker argument is the SQL text, and the result
        /// is stored directly in the shared dtFiles field.
        /// </summary>
        private void UICrashHandler_DoWork(object sender, DoWorkEventArgs e)
        {
            String sQuery = (String)e.Argument;
            dtFiles = get_Data(sQuery);
        }

        private void UICrashHandler_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {

        }

        /// <summary>
        /// Sizes the control to the primary screen's width and to its height minus 50, and makes
        /// the grid 30 pixels wider than the control.
        /// </summary>
        private void RestoreUIControl_Load(object sender, EventArgs e)
        {
            try
            {
                this.Width = Screen.PrimaryScreen.Bounds.Width;
                this.Height = Screen.PrimaryScreen.Bounds.Height - 50;
                sgFiles.Width = this.Width + 30;
                chkLatest.Checked = true;
            }
            catch (Exception)
            {

            }
        }

        /// <summary>
        /// Reads every row from the reader and turns it into a cRestore added to cRestoreList, with
        /// a status message giving the running count. Null or empty columns get defaults, such as
        /// the current time for DateStamp and "1000" for BackupLocation. An exception on any row
        /// stops the loop, but the rows already added stay in the list.
        /// </summary>
        private void get_Million_Data(System.Data.Common.DbDataReader oleReader)
        {

            try
            {
                Manager.WriteLog("CALLING get_Million_Data(UI)...");

                long iID;
                long iFileCountOnArray = 0;
                string sOrigName = "";
                bool bPathID = false;

                long lngPathID = 0;

                // Manager.strLPBSID is cleared here. Both branches below assign it the current ID,
                // so after the loop it holds the ID of the last row read.
                Manager.strLPBSID = "";

                Manager.strLPID = lngSetID.ToString();

                string sVMPatchName = "";

                ArrayList alVMPatchName = new ArrayList();
                ArrayList alPathID = new ArrayList();

                if (oleReader != null)
                {
                    while (oleReader.Read())
                    {
                        if (oleReader["ID"] == null || oleReader["ID"] == DBNull.Value)
                        {
                            iID = 0;
                        }
                        else
                        {
                            // An ID outside the Int32 range throws here and ends the whole read
                            // through the outer catch.
                            iID = Convert.ToInt32(oleReader["ID"]);
                        }

                        sOrigName = "";

                        if (Manager.strLPBSID == "")
                        {
                            Manager.strLPBSID = iID.ToString();
                        }
                        else
                        {
                            Manager.strLPBSID = iID.ToString();
                        }

                        string sLPathID = "";
                        if (oleReader["LPathID"] == null || oleReader["LPathID"] == DBNull.Value)
                        {
                            sLPathID = "";
                        }
                        else
                        {
                            sLPathID = Convert.ToString(oleReader["LPathID"]);
                        }

                        lngPathID = 0;
                        bPathID = false;
                        // An LPathID that is blank or "0" means the row has no long path, so
                        // bPathID stays false and lngPathID stays 0.
                        if ((!string.IsNullOrEmpty(sLPathID)) && (sLPathID.Trim() != "0"))
                        {
                            bPathID = true;
                            lngPathID = Convert.ToInt32(sLPathID);
                            Manager.WriteLog("LPathID - " + lngPathID);
                        }

                        // A DBNull OrigName is read as "". Any exception ends the whole loop through
                        // the outer catch, so the rows already read stay in cRestoreList.
                        sOrigName = oleReader.IsDBNull(oleReader.GetOrdinal("OrigName")) ? "" : oleReader.GetString(oleReader.GetOrdinal("OrigName"));

                        if (sOrigName == string.Empty)
                        {
                            if ((!oleReader["OrigName"].Equals(DBNull.Value)) && Convert.ToString(oleReader["OrigName"]) != "")
                            {
                                sOrigName = Convert.ToString(oleReader["OrigName"]);
                            }
                            else
                            {
                                sOrigName = "";
                            }
                        }

                        string sFileOnly;
                        // When File is empty, the file value falls back to OrigName.
                        if ((!oleReader["File"].Equals(DBNull.Value)) && Convert.ToString(oleReader["File"]) != "")
                        {
                            sFileOnly = Convert.ToString(oleReader["File"]);
                        }
                        else
                        {
                            sFileOnly = sOrigName;
                        }

                        if ((!oleReader["File"].Equals(DBNull.Value)) && Convert.ToString(oleReader["File"]) != "")
                        {
                            sFileOnly = Convert.ToString(oleReader["File"]);
                        }
                        else
                        {
                            sFileOnly = sOrigName;
                        }

                        string sExtension;
                        if ((!oleReader["Extension"].Equals(DBNull.Value)) && Convert.ToString(oleReader["Extension"]) != "")
                        {
                            sExtension = Convert.ToString(oleReader["Extension"]);
                        }
                        else
                        {
                            sExtension = "";
                        }


                        long lSetNameID;
                        if ((!oleReader["SetNameID"].Equals(DBNull.Value)) && Convert.ToString(oleReader["SetNameID"]) != "")
                        {
                            lSetNameID = Convert.ToInt32(oleReader["SetNameID"]);
                        }
                        else
                        {
                            lSetNameID = 0;
                        }

                        DateTime dtDateStamp;
                        if ((!oleReader["DateStamp"].Equals(DBNull.Value)) && Convert.ToString(oleReader["DateStamp"]) != "")
                        {
                            dtDateStamp = Convert.ToDateTime(oleReader["DateStamp"]);
                        }
                        else
                        {
                            dtDateStamp = DateTime.Now;
                        }

                        string sAttr;
                        if ((!oleReader["Attributes"].Equals(DBNull.Value)) && Convert.ToString(oleReader["Attributes"]) != "")
                        {
                            // The Attributes text goes through DecryptString before it is stored
                            // on the row.
                            sAttr = DecryptString(Convert.ToString(oleReader["Attributes"]));
                        }
                        else
                        {
                            sAttr = "";
                        }

                        short sStore;
                        if ((!oleReader["StoreMethod"].Equals(DBNull.Value)) && Convert.ToString(oleReader["StoreMethod"]) != "")
                        {
                            sStore = Convert.ToInt16(oleReader["StoreMethod"]);
                        }
                        else
                        {
                            sStore = 0;
                        }

                        string sRtFile;
                        // With StoreMethod 0 the restore name is Filename, a dot and the
                        // extension: "report" and "doc" give "report.doc", and an empty extension
                        // gives "report.". Any other StoreMethod uses StoreName.
                        if (sStore == 0)
                        {
                            if ((!oleReader["Filename"].Equals(DBNull.Value)) && Convert.ToString(oleReader["Filename"]) != "")
                            {
                                sRtFile = Convert.ToString(oleReader["Filename"]) + "." + sExtension;
                            }
                            else
                            {
                                sRtFile = "";
                            }
                        }
                        else
                        {
                            if ((!oleReader["StoreName"].Equals(DBNull.Value)) && Convert.ToString(oleReader["StoreName"]) != "")
                            {
                                sRtFile = Convert.ToString(oleReader["StoreName"]);
                            }
                            else
                            {
                                sRtFile = "";
                            }
                        }

                        short sEncrypt = 0;
                        if ((!oleReader["EncryptMethod"].Equals(DBNull.Value)) && Convert.ToString(oleReader["EncryptMethod"]) != "")
                        {
                            sEncrypt = Convert.ToInt16(oleReader["EncryptMethod"]);
                        }
                        else
                        {
                            sEncrypt = 0;
                        }

                        string sSubFolder;
                        if ((!oleReader["SubFolder"].Equals(DBNull.Value)) && Convert.ToString(oleReader["SubFolder"]) != "")
                        {
                            sSubFolder = Convert.ToString(oleReader["SubFolder"]);
                        }
                        else
                        {
                            sSubFolder = "";
                        }

                        string sBackLocation;
                        if ((!oleReader["BackupLocation"].Equals(DBNull.Value)) && Convert.ToString(oleReader["BackupLocation"]) != "")
                        {
                            sBackLocation = Convert.ToString(oleReader["BackupLocation"]);
                        }
                        else
                        {
                            sBackLocation = "1000";
                        }


                        double sOrigSize;
                        if ((!oleReader["OrigSize"].Equals(DBNull.Value)) && Convert.ToString(oleReader["OrigSize"]) != "")
                        {
                            sOrigSize = Convert.ToDouble(oleReader["OrigSize"]);
                        }
                        else
                        {
                            sOrigSize = 0.0;
                        }

                        double sPrepSize;
                        if ((!oleReader["PrepSize"].Equals(DBNull.Value)) && Convert.ToString(oleReader["PrepSize"]) != "")
                        {
                            sPrepSize = Convert.ToDouble(oleReader["PrepSize"]);
                        }
                        else
                        {
                            sPrepSize = 0.0;
                        }

                        int sPatch;
                        if ((!oleReader["Patch"].Equals(DBNull.Value)) && Convert.ToString(oleReader["Patch"]) != "")
                        {
                            sPatch = Convert.ToInt32(oleReader["Patch"]);
                        }
                        else
                        {
                            sPatch = 0;
                        }

                        string sPlugIn;
                        if ((!oleReader["Plugin"].Equals(DBNull.Value)) && Convert.ToString(oleReader["Plugin"]) != "")
                        {
                            sPlugIn = Convert.ToString(oleReader["Plugin"]);
                        }
                        else
                        {
                            sPlugIn = "";
                        }

                        string sDependentFolder;
                        if ((!oleReader["DependentFolder"].Equals(DBNull.Value)) && Convert.ToString(oleReader["DependentFolder"]) != "")
                        {
                            sDependentFolder = Convert.ToString(oleReader["DependentFolder"]);
                        }
                        else
                        {
                            sDependentFolder = "";
                        }

                        // A DependentFolder of "Full" is treated as having no dependent folder.
                        if (sDependentFolder == "Full")
                        {
                            sDependentFolder = "";
                        }


                        string sFullPFolder;
                        if ((!oleReader["FullPFolder"].Equals(DBNull.Value)) && Convert.ToString(oleReader["FullPFolder"]) != "")
                        {
                            sFullPFolder = Convert.ToString(oleReader["FullPFolder"]);
                        }
                        else
                        {
                            sFullPFolder = "";
                        }

                        string sPatchName = "";
                        string sPatchPathWithName = "";
                        bool bPatchExists = false;
                        // The patch file name is joined, via AppendBS, onto the path from
                        // getPatchRefPath, and its existence on disk is checked below.
                        if ((!oleReader["PatchName"].Equals(DBNull.Value)) && Convert.ToString(oleReader["PatchName"]) != "")
                        {
                            sPatchName = Convert.ToString(oleReader["PatchName"]);
                            if (sPatchName != null || sPatchName != "" || sPatchName != " ")
                            {
                                sPatchPathWithName = AppendBS(getPatchRefPath()) + sPatchName;
                            }
                        }
                        else
                        {
                            sPatchPathWithName = null;
                        }

                        // With no PatchName the path is null, so bPatchExists stays false.
                        if (sPatchPathWithName != null)
                        {
                            if (File.Exists(sPatchPathWithName))
                            {
                                bPatchExists = true;
                            }
                            else
                            {
                                bPatchExists = false;
                            }
                        }

                        // For rows with this SetName, PlugIn is rebuilt from the File value. The
                        // part that FileNameOnly returns for File is replaced with FileNameOnly of
                        // OrigName. sVMPatchName carries the File value across consecutive
                        // matching rows, and any other row clears it.
                        if ((!oleReader["SetName"].Equals(DBNull.Value)) && Convert.ToString(oleReader["SetName"]) == "VMware")
                        {
                            if (sVMPatchName == "")
                            {
                                sVMPatchName = sFileOnly;
                                sPlugIn = sVMPatchName.Replace(FileNameOnly(sVMPatchName), FileNameOnly(sOrigName));
                            }
                            else if (sPlugIn == sVMPatchName)
                            {
                                sPlugIn = sVMPatchName.Replace(FileNameOnly(sVMPatchName), FileNameOnly(sOrigName));
                            }
                            else
                            {
                                sVMPatchName = sFileOnly;
                                sPlugIn = sVMPatchName.Replace(FileNameOnly(sVMPatchName), FileNameOnly(sOrigName));
                            }

                            sPatchPathWithName = (sPatchPathWithName ?? "").Replace("BitBackup", "VMBackup");
                            // For these rows the patch name always ends up as "VMBackup", whatever
                            // the line above produced.
                            sPatchPathWithName = "VMBackup";

                            // alVMPatchName collects each distinct PlugIn value once.
                            if (alVMPatchName.Count > 0)
                            {
                                if (!alVMPatchName.Contains(sPlugIn))
                                {
                                    alVMPatchName.Add(sPlugIn);
                                }
                            }
                            else
                            {
                                alVMPatchName.Add(sPlugIn);
                            }
                            // Manager is left holding the OrigName of the last matching row and a
                            // flag marking the load as this backup kind.
                            Manager.strVMFilePath = sOrigName;
                            Manager.bSIsVMBackup = true;
                        }
                        else
                        {
                            sVMPatchName = "";
                        }
                        Manager.WriteLog("sFileOnly - " + sFileOnly);
                        Manager.WriteLog("sfile - " + sOrigName);
                        Manager.WriteLog("PlugIn - " + sPlugIn);

                        // sFileOnly is passed in two argument positions. The fields after the
                        // constructor are set separately.
                        cRestore restoreRow = new cRestore(iID, sFileOnly, sExtension, sSubFolder, lSetNameID, dtDateStamp, sAttr, sFileOnly, sStore, sRtFile, sEncrypt, sPlugIn, sOrigName, sOrigSize, sPrepSize, sPatch, "", false, "", lngPathID, sBackLocation);
                        restoreRow.bPathID = bPathID;
                        restoreRow.FullPFolder = sFullPFolder;
                        restoreRow.PatchName = sPatchPathWithName;
                        restoreRow.bPatchExists = bPatchExists;
                        restoreRow.DependentFolder = sDependentFolder;

                        Manager.WriteLog("FileName - " + restoreRow.FileName);
                        Manager.WriteLog("File - " + restoreRow.File);
                        Manager.WriteLog("PlugIn - " + restoreRow.PlugIn);

                        cRestoreList.Add(restoreRow);
                        iFileCountOnArray++;

                        // The status text is taken from the language file when bLoadCustom is set,
                        // and is "Restoring ... (25) file(s)" otherwise, for example at the 25th
                        // row.
                        if (bLoadCustom)
                        {
                            sMsg1 = getcultureText(langfile, "NGRestore", "msgrestoring", "Restore") + " ...";
                        }
                        else
                        {
                            sMsg1 = "Restoring ...";
                        }
                        if (bLoadCustom)
                        {
                            AddStatus(sMsg1 + " (" + iFileCountOnArray + ") " + getcultureText(langfile, "NGRestore", "lblFiles", "File(s)"));
                        }
                        else
                        {
                            AddStatus(sMsg1 + " (" + iFileCountOnArray + ") file(s)");
                        }
                        Application.DoEvents();
                    }
                    // The reader is closed only after the last row, so an exception leaves it open
                    // for the caller.
                    oleReader.Close();
                }

            }
            catch (Exception ex)
            {
                Manager.WriteLog("Excp(get_Million_Data(UI)) - " + ex.Message);
            }
        }

        /// <summary>
        /// Reads the backup sets that have a non-empty NTFSFileName into the shared
        /// dtNTFSPermission table and returns that table. For MDB it opens the database file named
        /// by the registry's ClientDB folder. For MSSQL it uses _ConnString instead.
        /// </summary>
        private DataTable GetNTFSPermissionFileInfo()
        {
            Manager.WriteLog("CALLING GetNTFSPermissionFileInfo()...");
            string FilePath = null;
            string sConn = null;
            // An empty machine name opens the local machine's registry hive.
            RegistryKey lm = RegistryKey.OpenRemoteBaseKey(RegistryHive.LocalMachine, "");
            RegistryKey key2 = lm.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");
            string DBPath;
            try
            {
                // A missing key leaves key2 null, so this line throws inside the try, FilePath
                // stays null, and the fixed fallback path is used below.
                DBPath = key2.GetValue("ClientDB").ToString();
                FilePath = System.IO.Path.Combine(DBPath, "backup.mdb");
            }
            catch (Exception e)
            {
                Manager.WriteLog("Error in GetNTFSPermissionFileInfo() - " + e.Message);
            }
            if (sConn == null)
            {
                if (FilePath == null)
                {
                    FilePath = @"C:\Program Files\QuadaVio\backup.mdb";
                }
                sConn = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + FilePath;
            }
            String ConnString = sConn;

            string myquery = "";
            try
            {
                myquery = "SELECT * FROM [BackupSet] WHERE NTFSFileName <> ''";
                Manager.WriteLog("QUERY - " + myquery);
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    //MS Access
                    OleDbConnection Connection = new OleDbConnection(ConnString);
                    try
                    {
                        OleDbCommand oleCommand = new OleDbCommand();
                        OleDbDataAdapter dataAdap = new OleDbDataAdapter();
                        Connection.Open();
                        oleCommand = new OleDbCommand(myquery, Connection);
                        dataAdap.SelectCommand = oleCommand;
                        // Fill adds rows to whatever dtNTFSPermission already holds, so calling
                        // this again without clearing the table can repeat rows.
                        dataAdap.Fill(dtNTFSPermission);
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in GetNTFSPermissionFileInfo() - " + ex.Message);
                        Connection.Dispose();
                        Connection = null;
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    SqlConnection sqlConn1 = new SqlConnection(_ConnString);
                    try
                    {
                        SqlCommand sqlComm;
                        SqlDataAdapter dataAdap = new SqlDataAdapter();

                        sqlConn1.Open();
                        sqlComm = new SqlCommand(myquery, sqlConn1);
                        dataAdap.SelectCommand = sqlComm;
                        dataAdap.Fill(dtNTFSPermission);
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in GetNTFSPermissionFileInfo() - " + ex.Message);
                        sqlConn1.Dispose();
                    }
                }
                // Errors are only logged, so the caller may get an empty or partly filled table.
                return dtNTFSPermission;
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in GetNTFSPermissionFileInfo() - " + ex.Message);
                return dtNTFSPermission;
            }
        }

        /// <summary>
        /// Copies the database settings from Manager into fields and builds _ConnString. For MSSQL
        /// it uses integrated security, or a SQL login when a user name is set. For MDB it builds a
        /// Jet string with a fixed default file path. It then publishes the string to
        /// Manager.ConnString and opens the long-lived oleDB or sqlConn connection.
        /// </summary>
        private void InitiateConnection()
        {
            try
            {
                Manager.WriteLog("CALLING InitiateConnection(UI)...");

                try
                {
                    intDBType = Manager.DBType;
                    sDBServer = Manager.DBServer;
                    sDBDatabase = Manager.DBName;
                    sDBUser = Manager.DBUser;
                    sDBPass = Manager.DBPass;
                    _DBPath = Manager.DBPath;

                    if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                    {
                        Manager.WriteLog("STEP 1");
                        // Connection Timeout=0 makes opening wait without limit.
                        // MultipleActiveResultSets lets several readers run on the shared
                        // connection at once.
                        _ConnString = "Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";Integrated Security=SSPI;MultipleActiveResultSets=true;Connection Timeout=0;";
                        if (!string.IsNullOrEmpty(sDBUser))
                        {
                            _ConnString = "Data Source=" + sDBServer + ";user id=" + sDBUser + ";password=" + sDBPass + ";Initial Catalog=" + sDBDatabase + ";MultipleActiveResultSets=true;Connection Timeout=0;";

                        }
                    }
                    else
                    {
                        Manager.WriteLog("STEP 2");
                        if (_DBPath == null)
                        {
                            _DBPath = @"C:\Program Files\QuadaVio\backup.mdb";
                        }

                        if (intDBType == Manager.eDataBaseType.MDB)
                        {
                            _ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                        }
                    }
                }
                catch (Exception ex)
                {
                    Manager.WriteLog("STEP 3");
                    Manager.WriteLog("Error - " + ex.Message);
                }
                Manager.WriteLog("STEP 4 - DBType - " + Manager.DBType.ToString());


                Manager.ConnString = _ConnString;

                // This repeats the MDB fallback in case the block above threw before _ConnString
                // was assigned.
                if (_ConnString == null)
                {
                    if (_DBPath == null)
                    {
                        _DBPath = @"C:\Program Files\QuadaVio\backup.mdb";
                    }

                    if (intDBType == Manager.eDataBaseType.MDB)
                    {
                        _ConnString = "Provider=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Data Source=" + _DBPath;
                    }
                }
                // The string is published again, because the fallback above may have just built
                // it.
                Manager.ConnString = _ConnString;
                // The password is masked wherever it occurs in the string. If no string was built,
                // this call throws and the outer catch logs it, so no connection is opened.
                Manager.WriteLog("STEP 4 - ConnString - " + (string.IsNullOrEmpty(sDBPass) ? _ConnString.ToString() : _ConnString.Replace(sDBPass, "*****")));

                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    oleDB = new OleDbConnection(_ConnString);
                    oleDB.Open();
                    Manager.WriteLog("STEP 5 OLEDB Opened.");
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    sqlConn = new SqlConnection(_ConnString);
                    sqlConn.Open();
                    Manager.WriteLog("STEP 5 SQLDB Opened.");
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error --- " + ex.Message, 0);
            }
        }

        /// <summary>
        /// Calls InitiateConnection first, which sets _ConnString and opens the shared connection.
        /// It then reads the Preferences table over a separate short-lived connection and stores
        /// the first row's TempPath in sClientTempPath. With no rows or on error, sClientTempPath
        /// keeps its earlier value, and a DBNull TempPath becomes "".
        /// </summary>
        private void GetClientTempPath()
        {
            Manager.WriteLog("CALLING GetClientTempPath()...");
            InitiateConnection();
            string myquery = "";
            DataTable dt = new DataTable();
            try
            {
                myquery = "SELECT * FROM [Preferences]";
                Manager.WriteLog("QUERY - " + myquery);
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection Connection = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand oleCommand = new OleDbCommand(myquery, Connection);
                            Connection.Open();
                            OleDbDataAdapter dataAdap = new OleDbDataAdapter();
                            dataAdap.SelectCommand = oleCommand;
                            dataAdap.Fill(dt);
                            Connection.Close();
                            dataAdap = null;
                            oleCommand = null;
                        }
                        if (dt != null && dt.Rows.Count > 0)
                        {
                            sClientTempPath = Convert.ToString(dt.Rows[0]["TempPath"]);
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in GetClientTempPath() - " + ex.Message);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    //MS SQL
                    try
                    {
                        using (SqlConnection sqlConn = new SqlConnection(_ConnString))
                        {
                            SqlCommand sqlComm = new SqlCommand(myquery, sqlConn);
                            sqlConn.Open();
                            SqlDataAdapter dataAdap = new SqlDataAdapter();
                            dataAdap.SelectCommand = sqlComm;
                            dataAdap.Fill(dt);
                            sqlConn.Close();
                            dataAdap = null;
                            sqlComm = null;
                        }
                        if (dt != null && dt.Rows.Count > 0)
                        {
                            sClientTempPath = Convert.ToString(dt.Rows[0]["TempPath"]);
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in GetClientTempPath() - " + ex.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in GetClientTempPath() - " + ex.Message);
            }
        }
    }
}
