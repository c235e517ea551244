/*
 * Turns a restore search into SQL Server queries and loads the resulting rows as restore entries.
 * Unless the mask is "-1", RestoreQuery_SQL_NewUI first recreates the views FullCatalogBySet,
 * qryGetLatestBySet and qryGetLatest. For a latest-only search it also recreates FullCatalogLatest
 * or FullCatalogLatestBySet, then opens a reader on FullCatalog or one of those views, filtered by
 * set, name mask, status, date and backup location. get_Million_Data consumes such a reader,
 * builds one cRestore per row, appends it to GarleVikUI.cRestoreList and shows a running count
 * through GarleVikUI.AddStatus. Both methods catch exceptions in their bodies and log them through
 * Manager.WriteLog, so a failure shows up as a null reader, an unchanged view or a shorter list,
 * while the load also sets shared Manager fields.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using Restore.UIControls;

namespace CalbeZo
{
    #region "calbeZo"
    public partial class calbeZo : System.Windows.Forms.Form
    {
        #region "get_Million_Data"
        /// <summary>
        /// Reads every row from the reader into GarleVikUI.cRestoreList, one cRestore per catalog
        /// row, in reader order. A null reader adds nothing. Any exception stops the load, keeps
        /// the rows already added and is only logged. The reader is closed only when the loop
        /// completes normally.
        /// </summary>
        public void get_Million_Data(SqlDataReader sqlReader)
        {
            try
            {
                Restore.UIControls.Manager.WriteLog("CALLING get_Million_Data(SQL(ctrl))...");
                // Per-row values are declared once outside the loop and reassigned for each row.
                // sVMFile is different: it keeps its value from one row to the next and is used by
                // the VMware block below.
                long lCatalogID;
                long lRowCount = 0;
                long id1sbase = 0;
                long tempid2sbase = 0;
                string sFile = "";
                bool bPathIDExists = false;
                long lPathID = 0;
                string sFileOnly, sExt, sAttr, sStoreName;
                string sSubFolder = "";
                long lSetNameID;
                int iStoreMethod;
                int iEncryptMethod = 0;
                DateTime dtDateStamp;
                double dOrgSize, dPrepSize;
                int intPatchType;
                string sPluginName, sDependentFolder, sFullPFolder, sPatchName;
                string sVMFile = "";
                string sVMFilePath = "";
                bool bPatchExists = false;
                // strLPBSID is cleared here and then set to each row's catalog ID, so after the
                // load it holds the last row's ID, or stays empty when the reader has no rows.
                // strLPID is set to "0", the value of tempid2sbase.
                Manager.strLPBSID = "";
                Manager.strLPID = tempid2sbase.ToString();
                
                string sLastVMFile = null;
                System.Collections.ArrayList vmList = new System.Collections.ArrayList();
                System.Collections.ArrayList pathList = new System.Collections.ArrayList();

                if (sqlReader != null)
                {
                    // Columns are fetched by name, so the reader's query must return every column
                    // read below. The first missing name makes the indexer throw
                    // IndexOutOfRangeException, which ends the load in the outer catch.
                    while (sqlReader.Read())
                    {                        
                        // A DBNull or empty ID gives 0. Convert.ToInt32 throws for a value outside
                        // the Int32 range, so such a row ends the load even though lCatalogID
                        // itself is a long.
                        if (!(sqlReader["ID"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["ID"]) != "")
                            lCatalogID = Convert.ToInt32(sqlReader["ID"]);
                        else
                            lCatalogID = 0;

                        sFile = "";
                        if (Manager.strLPBSID == "")
                            Manager.strLPBSID = lCatalogID.ToString();
                        else
                            Manager.strLPBSID = lCatalogID.ToString();

                        // LPathID is read by ordinal, and Convert.ToString turns DBNull into an
                        // empty string. As a result, a null, empty or "0" value all leave
                        // bPathIDExists false and lPathID at 0, and no lookup is done.
                        string sLPathID = Convert.ToString(sqlReader.GetValue(sqlReader.GetOrdinal("LPathID")));

                        bPathIDExists = false;
                        lPathID = 0;
                        if (!string.IsNullOrEmpty(sLPathID) && sLPathID.Trim() != "0")
                        {
                            bPathIDExists = true;
                            lPathID = Convert.ToInt32(sLPathID);
                            Manager.WriteLog("LPathID - " + lPathID.ToString());
                        }
                        // OrigName is the default full name. It is replaced below only when
                        // lPathID matches a row of dsLPaths256.
                        sFile = Convert.ToString(sqlReader["OrigName"]);

                        // This is a linear scan over dsLPaths256 that stops at the first row whose
                        // LPathID equals lPathID. That row's SourceFolder and SourceFile are
                        // joined with one backslash, e.g. "C:\Data" and "a.txt" give
                        // "C:\Data\a.txt". With no match, or when dsLPaths256 is null or empty,
                        // sFile keeps OrigName.
                        if (bPathIDExists && dsLPaths256 != null && dsLPaths256.Rows.Count > 0)
                        {
                            for (int pdb = 0; pdb < dsLPaths256.Rows.Count; pdb++)
                            {
                                if (lPathID == (Convert.ToInt32(dsLPaths256.Rows[pdb]["LPathID"])))
                                {
                                    sFile = Convert.ToString(dsLPaths256.Rows[pdb]["SourceFolder"]) + "\\" + Convert.ToString(dsLPaths256.Rows[pdb]["SourceFile"]);
                                    break;

                                }
                            }
                        }
                        // Reached only when OrigName was DBNull or empty and no path row matched.
                        // Because Convert.ToString of DBNull returns an empty string, both cases
                        // leave sFile empty.
                        if (sFile == String.Empty)
                        {
                            if (!(sqlReader["OrigName"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["OrigName"]) != "")
                                sFile = Convert.ToString(sqlReader["OrigName"]);
                            else
                                sFile = "";
                        }


                        // The File column supplies the short name sFileOnly. When File is DBNull
                        // or empty, the full sFile is used instead, so sFileOnly is never null.
                        if (!(sqlReader["File"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["File"]) != "")
                        {
                            sFileOnly = Convert.ToString(sqlReader["File"]);
                        }
                        else
                        {
                            sFileOnly = sFile;
                        }



                        if (!(sqlReader["File"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["File"]) != "")
                        {
                            sFileOnly = Convert.ToString(sqlReader["File"]);
                        }
                        else
                        {
                            sFileOnly = sFile;
                        }



                        if (!(sqlReader["Extension"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["Extension"]) != "")
                            sExt = Convert.ToString(sqlReader["Extension"]);
                        else
                            sExt = "";

                        if (!(sqlReader["SetNameID"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["SetNameID"]) != "")
                            lSetNameID = Convert.ToInt32(sqlReader["SetNameID"]);
                        else
                            lSetNameID = 0;

                        // A missing DateStamp is replaced with the current local time at the
                        // moment the row is read, not with a value from the catalog.
                        if (!(sqlReader["DateStamp"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["DateStamp"]) != "")
                            dtDateStamp = Convert.ToDateTime(sqlReader["DateStamp"]);
                        else
                            dtDateStamp = System.DateTime.Now;

                        // The Attributes text is passed through GarleVikUI.DecryptString. A DBNull
                        // or empty value skips that call and gives an empty sAttr.
                        if (!(sqlReader["Attributes"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["Attributes"]) != "")
                            sAttr = GarleVikUI.DecryptString(Convert.ToString(sqlReader["Attributes"]));
                        else
                            sAttr = "";

                        // StoreMethod decides where sStoreName comes from; DBNull or empty counts
                        // as 0. For 0 it is Filename plus "." plus the extension, e.g. "abc" and
                        // "txt" give "abc.txt", and an empty extension gives "abc.". Any other
                        // value takes StoreName as stored. Convert.ToInt16 throws for values
                        // outside the Int16 range.
                        if (!(sqlReader["StoreMethod"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["StoreMethod"]) != "")
                            iStoreMethod = Convert.ToInt16(sqlReader["StoreMethod"]);
                        else
                            iStoreMethod = 0;

                        if (iStoreMethod == 0)
                        {
                            if (!(sqlReader["Filename"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["Filename"]) != "")
                                sStoreName = Convert.ToString(sqlReader["Filename"]) + "." + sExt;
                            else
                                sStoreName = "";
                        }
                        else
                        {
                            if (!(sqlReader["StoreName"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["StoreName"]) != "")
                                sStoreName = Convert.ToString(sqlReader["StoreName"]);
                            else
                                sStoreName = "";
                        }

                        // EncryptMethod follows the same rule as StoreMethod, with 0 for DBNull or
                        // empty. It is only passed on to cRestore.
                        if (!(sqlReader["EncryptMethod"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["EncryptMethod"]) != "")
                            iEncryptMethod = Convert.ToInt16(sqlReader["EncryptMethod"]);
                        else
                            iEncryptMethod = 0;

                        if (!(sqlReader["SubFolder"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["SubFolder"]) != "")
                            sSubFolder = Convert.ToString(sqlReader["SubFolder"]);
                        else
                            sSubFolder = "";

                        // Both sizes are read as doubles and default to 0 when DBNull or empty, so
                        // a zero size cannot be told apart from a missing one.
                        if (!(sqlReader["OrigSize"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["OrigSize"]) != "")
                            dOrgSize = Convert.ToDouble(sqlReader["OrigSize"]);
                        else
                            dOrgSize = 0;

                        if (!(sqlReader["PrepSize"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["PrepSize"]) != "")
                            dPrepSize = Convert.ToDouble(sqlReader["PrepSize"]);
                        else
                            dPrepSize = 0;

                        if (!(sqlReader["Patch"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["Patch"]) != "")
                            intPatchType = Convert.ToInt32(sqlReader["Patch"]);
                        else
                            intPatchType = 0;

                        // sPluginName starts as the Plugin column. For VMware rows the block below
                        // replaces it and compares the raw column value against sVMFile.
                        if (!(sqlReader["Plugin"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["Plugin"]) != "")
                            sPluginName = Convert.ToString(sqlReader["Plugin"]);
                        else
                            sPluginName = "";

                        if (!(sqlReader["DependentFolder"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["DependentFolder"]) != "")
                            sDependentFolder = Convert.ToString(sqlReader["DependentFolder"]);
                        else
                            sDependentFolder = "";

                        // A DependentFolder of exactly "Full" (case-sensitive) is treated the same
                        // as no dependent folder.
                        if (sDependentFolder == "Full") { sDependentFolder = ""; }

                        if (!(sqlReader["FullPFolder"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["FullPFolder"]) != "")
                            sFullPFolder = Convert.ToString(sqlReader["FullPFolder"]);
                        else
                            sFullPFolder = "";

                        // A non-empty PatchName is turned into a path: the result of
                        // getPatchRefPath, passed through GarleVikUI.AppendBS, comes first,
                        // followed by the column value. DBNull or empty leaves sPatchName null.
                        if (!(sqlReader["PatchName"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["PatchName"]) != "")
                        {
                            sPatchName = Convert.ToString(sqlReader["PatchName"]);
                            if (sPatchName != null || sPatchName != "" || sPatchName != " ")
                            {
                                sPatchName = GarleVikUI.AppendBS(getPatchRefPath()) + sPatchName;
                            }
                        }
                        else
                            sPatchName = null;

                        // File.Exists is checked here, before the VMware block may replace
                        // sPatchName. For VMware rows bPatchExists therefore still reflects the
                        // path built above, and a null name never touches the file system.
                        bPatchExists = false;
                        if ((sPatchName != null) && File.Exists(sPatchName))
                            bPatchExists = true;


                        //skip the multiple vmware file
                        if (!(sqlReader["SetName"].Equals(System.DBNull.Value)) && Convert.ToString(sqlReader["SetName"]) == "VMware")
                        {
                            // sVMFile persists across rows and is reset by any non-VMware row, so
                            // it follows the current run of consecutive VMware rows. A row whose
                            // Plugin equals sVMFile keeps the previous sVMFile; the first row of a
                            // run, or a row whose Plugin differs, takes this row's sFileOnly.
                            // Every branch then sets sPluginName to sVMFile with its file-name
                            // part replaced by sFile's file-name part.
                            if (sVMFile == "")
                            {
                                sVMFile = sFileOnly;
                                sPluginName = sVMFile.Replace(GarleVikUI.FileNameOnly(sVMFile), GarleVikUI.FileNameOnly(sFile));
                            }
                            else if (sPluginName == sVMFile)
                                sPluginName = sVMFile.Replace(GarleVikUI.FileNameOnly(sVMFile), GarleVikUI.FileNameOnly(sFile));
                            else
                            {
                                sVMFile = sFileOnly;
                                sPluginName = sVMFile.Replace(GarleVikUI.FileNameOnly(sVMFile), GarleVikUI.FileNameOnly(sFile));
                            }
                            
                            string sVMwareName = "VMware - " + GarleVikUI.FileNameOnly(sVMFile).Replace(".vmx", "");
                            // For VMware rows, sPatchName ends up as the plain text "VMBackup",
                            // whatever the PatchName column held.
                            if (sPatchName != null)
                                sPatchName = sPatchName.Replace("BitBackup", "VMBackup");
                            sPatchName = "VMBackup";
                            // vmList collects each distinct sPluginName of VMware rows in
                            // first-seen order. ArrayList.Contains compares strings with Equals,
                            // so names that differ only in letter case are both kept.
                            if (vmList.Count > 0)
                            {
                                if (!vmList.Contains(sPluginName))
                                    vmList.Add(sPluginName);
                            }
                            else
                                vmList.Add(sPluginName);

                            // These are shared Manager fields. After the load, strVMFilePath holds
                            // the sFile of the last VMware row. bSIsVMBackup becomes true once any
                            // VMware row is seen and is not set back to false here when there are
                            // none.
                            Manager.strVMFilePath = sFile;
                            Manager.bSIsVMBackup = true;
                                                        
                        }
                        else
                            sVMFile = "";

                        Manager.WriteLog("sfile - " + sFile + "; sFileOnly - " + sFileOnly);
                        

						// The constructor receives sFile in two positions and the fixed values "",
						// false and "" before lPathID. bPathID, FullPFolder, PatchName,
						// bPatchExists and DependentFolder are set as properties right after
						// construction.
						Restore.UIControls.cRestore oRst = new Restore.UIControls.cRestore(
							lCatalogID,
							sFileOnly,
							sExt,
							sSubFolder,
							lSetNameID,
							dtDateStamp,
							sAttr,
							sFile,
							iStoreMethod,
							sStoreName,
                            iEncryptMethod,
							sPluginName,
							sFile,
							dOrgSize,
							dPrepSize,
                            intPatchType,
                            "",
                            false,
                            "",
							lPathID
							);
                        oRst.bPathID = bPathIDExists;
                        oRst.FullPFolder = sFullPFolder;
                        oRst.PatchName = sPatchName;
                        oRst.bPatchExists = bPatchExists;
                        oRst.DependentFolder = sDependentFolder;

                        // This method does not clear GarleVikUI.cRestoreList first, so these rows
                        // follow whatever the list already holds.
                        GarleVikUI.cRestoreList.Add(oRst);
                        lRowCount = lRowCount + 1;
						// The status text is looked up again for each row. With bLoadCustom set it
						// comes from the MsgLoading key of the "restore" section of langfile, with
						// the English text passed as the last argument. It is shown with the
						// running count, e.g. "Loading Please Wait ... (3)" after the third row.
						if (bLoadCustom == true)
						{
							sMsg1 = GetIniFileString(langfile, "restore", "MsgLoading", "Loading Please Wait ...");
						}
						else
							sMsg1 = "Loading Please Wait ...";

						GarleVikUI.AddStatus(sMsg1 + " (" + lRowCount + ")");

                    }
                    // Closing the reader also closes its connection only if the reader was opened
                    // with CommandBehavior.CloseConnection, which both paths of
                    // RestoreQuery_SQL_NewUI do.
                    sqlReader.Close();
                }
            }
            catch (System.Exception ex)
            {
                // The catch sits outside the while loop, so one failing row also drops every row
                // after it, and the caller gets no signal besides the log.
                Manager.WriteLog("Error(get_Million_Data(SQL)) - " + ex.Message);
            }

        }
        #endregion

        #region "RestoreQuery_SQL_NewUI"
        /// <summary>
        /// Returns a reader opened with CommandBehavior.CloseConnection, or null when the final
        /// query cannot be opened. lngSetID 0 means all sets, and bLatestOnly keeps one row per
        /// OrigName. sMask is a ';'-separated list of name patterns, or "-1" for the folder list.
        /// bAllDate turns off date filtering, and sDateSearch selects "Before Date", "Between
        /// Dates" or "On Date". sBackupLocation "Local", "Cloud" or "Server" adds a flag test.
        /// </summary>
        public SqlDataReader RestoreQuery_SQL_NewUI(long lngSetID, bool bLatestOnly, string sMask, System.DateTime dtFrom,
        System.DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch, string sBackupLocation)
        {
            Manager.WriteLog("CALLING RestoreQuery_SQL_NewUI(ctrl)...");

            int addWhere;
            string sQuery = null;
            string sFilterSetID = null;
            string sFilterExt = null;
            string sFilterMask = null;
            string sTable = null;
            string sFilterStatus = null;
            SqlDataReader _SqlReader = null;
            string strFilterDate = null;
            string strQuery = null;
            string strClause = " WHERE";
            string sPart = null;
            string sNextPart = null;
            // Date literals are written with en-US formatting, so the SQL text does not depend on
            // the culture of the machine running this code.
            System.Globalization.CultureInfo provider = new System.Globalization.CultureInfo("en-US");
            // A mask of "-1" skips every view and filter and returns the folders of the
            // FullCatalog rows whose Restore flag is -1.
            if (sMask == "-1")
            {
                // Each Filename is cut at its last backslash: CHARINDEX on the reversed text finds
                // that backslash counted from the end, and LEFT keeps what precedes it. For
                // example "C:\A\b.txt" has length 10 and the backslash 6th from the end, so
                // LEFT(…, 4) gives "C:\A". A name without a backslash gives CHARINDEX 0 and is
                // kept whole. DISTINCT leaves one row per folder.
                sQuery = "SELECT DISTINCT(LEFT([Filename], LEN([Filename]) - CHARINDEX('\\',REVERSE([Filename])))) AS FolderName FROM FullCatalog WHERE Restore=-1";
                Manager.WriteLog("QUERY 1 - " + sQuery);
                try
                {
                    SqlConnection oConn = new SqlConnection(this._ConnString);
                    SqlCommand oCmd = new SqlCommand(sQuery, oConn);
                    oConn.Open();
                    _SqlReader = oCmd.ExecuteReader(CommandBehavior.CloseConnection);
                }
                catch (System.Exception ex)
                {
                    Manager.WriteLog("Error in QUERY 1 - " + ex.Message);
                }
            }
            else
            {
                try
                {
                    // DeleteQuery is called for the two grouping views before FullCatalogBySet,
                    // the view that qryGetLatestBySet reads. Any exception from these two calls is
                    // ignored and the rebuild continues.
                    DeleteQuery("qryGetLatestBySet");
                    DeleteQuery("qryGetLatest");
                }
                catch (System.Exception ex)
                {
                }

                try
                {
                    // SQL Server's CREATE VIEW fails when the name already exists, which is why
                    // DeleteQuery is called with each view's name before its CREATE VIEW. Each
                    // CREATE runs on its own connection inside a using block, and a failure is
                    // only logged before the next step runs.
                    sTable = "FullCatalogBySet";
                    DeleteQuery(sTable);
                    try
                    {
                        // This first FullCatalogBySet holds every FullCatalog row that has a
                        // matching SetNames row. For a latest-only search on one set, it is
                        // replaced further down by a set-filtered version.
                        sQuery = "SELECT FullCatalog.* FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID ";
                        Manager.WriteLog("QUERY 2 - CREATE VIEW  FullCatalogBySet AS " + sQuery);
                        using (SqlConnection sqlconn = new SqlConnection(this._ConnString))
                        {
                            SqlCommand obj_sq = new SqlCommand("CREATE VIEW  FullCatalogBySet AS " + sQuery, sqlconn);
                            sqlconn.Open();
                            obj_sq.ExecuteNonQuery();
                            sqlconn.Close();
                            obj_sq = null;
                        }
                    }
                    catch (System.Exception ex)
                    {
                        Manager.WriteLog("Error in QUERY 2 - " + ex.Message);
                    }


                    try
                    {
                        // One row per OrigName, with the largest DateStamp and the largest ID,
                        // each maximum taken on its own. The joins below match on ID, so the row
                        // chosen for a name is the one with the largest ID.
                        sQuery = "CREATE VIEW qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.[ID]) AS [ID] From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName";
                        Manager.WriteLog("QUERY 3 - " + sQuery);
                        using (SqlConnection sqlconn = new SqlConnection(this._ConnString))
                        {
                            SqlCommand obj_sq = new SqlCommand(sQuery, sqlconn);
                            sqlconn.Open();
                            obj_sq.ExecuteNonQuery();
                            sqlconn.Close();
                            obj_sq = null;
                        }
                    }
                    catch (System.Exception ex)
                    {
                        Manager.WriteLog("Error in QUERY 3 - " + ex.Message);
                    }

                    try
                    {
                        // strClause starts as " WHERE" and becomes " AND" once a condition is
                        // added, so the first condition opens the WHERE clause and later ones join
                        // it. For example, "Between Dates" with "Cloud" gives WHERE DateStamp >=
                        // from AND DateStamp <= to AND Substring(BackupLocation,3,1)='1', followed
                        // by GROUP BY OrigName.
                        strQuery = "CREATE VIEW qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";
                        // The date conditions are applied before grouping, so the latest row of a
                        // name is chosen only among rows inside the date range.
                        if (!(bAllDate))
                        {
                            // "Before Date" adds only an upper bound at dtFrom. Every other mode
                            // adds a lower bound at dtFrom. "Between Dates" adds an upper bound at
                            // dtTo, and "On Date" adds one at dtFrom plus one day. All bounds are
                            // inclusive.
                            if (sDateSearch == "Before Date")
                            {
                                strQuery = strQuery + strClause + " FullCatalog.DateStamp <= '" + dtFrom.ToString(provider) + "' ";
                                strClause = " AND";
                            }
                            else
                            {
                                if (dtFrom.ToString() != null)
                                {
                                    strQuery = strQuery + strClause + " FullCatalog.DateStamp >= '" + dtFrom.ToString(provider) + "' ";
                                    strClause = " AND";
                                }

                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                    {
                                        strQuery = strQuery + strClause + " FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                    }
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    // dtTo is overwritten with dtFrom plus one day. For a dtFrom
                                    // at midnight this covers the whole day up to and including
                                    // the next midnight. Later blocks in this call that read dtTo
                                    // see the new value.
                                    dtTo = dtFrom.AddDays(1);
                                    strQuery = strQuery + strClause + " FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                    strClause = " AND";
                                }
                            }
                        }

                        if (sBackupLocation != null)
                        {
                            // BackupLocation is tested as a string of flag characters with the
                            // 1-based SQL Substring: position 1 for "Server", 2 for "Local" and 3
                            // for "Cloud". A value "011" passes Local and Cloud but not Server.
                            // Any other non-null sBackupLocation adds no condition.
                            if (sBackupLocation == "Local")
                            {
                                strQuery = strQuery + strClause + " Substring(FullCatalog.BackupLocation,2,1)='1' ";
                            }
                            else if (sBackupLocation == "Cloud")
                            {
                                strQuery = strQuery + strClause + " Substring(FullCatalog.BackupLocation,3,1)='1' ";
                            }
                            else if (sBackupLocation == "Server")
                            {
                                strQuery = strQuery + strClause + " Substring(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                            strClause = " AND";
                        }

                        strQuery = strQuery + " GROUP BY FullCatalog.OrigName";
                        Manager.WriteLog("QUERY 4 - " + strQuery);
                        using (SqlConnection sqlconn = new SqlConnection(this._ConnString))
                        {
                            SqlCommand obj_sq = new SqlCommand(strQuery, sqlconn);
                            sqlconn.Open();
                            obj_sq.ExecuteNonQuery();
                            sqlconn.Close();
                            obj_sq = null;
                        }

                    }
                    catch (System.Exception ex)
                    {
                        Manager.WriteLog("Error in QUERY 4 - " + ex.Message);
                    }
                    // With bLatestOnly, the final SELECT reads a view that keeps one row per name:
                    // FullCatalogLatest for all sets, or FullCatalogLatestBySet for one set. The
                    // date and location filters are built into those views, so strFilterDate stays
                    // null for the final query.
                    if (bLatestOnly)
                    {
                        Manager.WriteLog("Loading Most Recent files...");
                        if (lngSetID == 0)
                        {
                            Manager.WriteLog("Filter by SetID - " + lngSetID);
                            try
                            {
                                sTable = "FullCatalogLatest";
                                DeleteQuery(sTable);
                                // FullCatalogLatest joins FullCatalog to qryGetLatest by ID and
                                // keeps only Status 2. A name whose chosen row has another Status
                                // drops out entirely rather than falling back to an older row. The
                                // date rules from qryGetLatest are applied again on this outer
                                // query.
                                sQuery = "SELECT FullCatalog.* FROM FullCatalog INNER JOIN qryGetLatest ON qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";
                                // The location test is added both when bAllDate is set and when it
                                // is not; only the date conditions depend on bAllDate.
                                if (!(bAllDate))
                                {
                                    if (sDateSearch == "Before Date")
                                    {
                                        sQuery = sQuery + "AND FullCatalog.DateStamp <= '" + dtFrom.ToString(provider) + "' ";
                                    }
                                    else
                                    {
                                        if (dtFrom.ToString() != null)
                                        {
                                            sQuery = sQuery + "AND FullCatalog.DateStamp >= '" + dtFrom.ToString(provider) + "' ";
                                        }
                                        if (sDateSearch == "Between Dates")
                                        {
                                            if (dtTo.ToString() != null)
                                            {
                                                sQuery = sQuery + "AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                            }
                                        }
                                        else if (sDateSearch == "On Date")
                                        {
                                            dtTo = dtFrom.AddDays(1);
                                            sQuery = sQuery + "AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                        }
                                    }
                                    if (sBackupLocation != null)
                                    {
                                        if (sBackupLocation == "Local")
                                        {
                                            sQuery = sQuery + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Cloud")
                                        {
                                            sQuery = sQuery + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Server")
                                        {
                                            sQuery = sQuery + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                        }
                                    }
                                }
                                else
                                {
                                    if (sBackupLocation != null)
                                    {
                                        if (sBackupLocation == "Local")
                                        {
                                            sQuery = sQuery + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Cloud")
                                        {
                                            sQuery = sQuery + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                        }
                                        else if (sBackupLocation == "Server")
                                        {
                                            sQuery = sQuery + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                        }
                                    }
                                }

                                Manager.WriteLog("QUERY 5 - CREATE VIEW " + sTable + " AS " + sQuery);
                                using (SqlConnection sqlconn = new SqlConnection(this._ConnString))
                                {
                                    SqlCommand obj_sq = new SqlCommand("CREATE VIEW " + sTable + " AS " + sQuery, sqlconn);
                                    sqlconn.Open();
                                    obj_sq.ExecuteNonQuery();
                                    sqlconn.Close();
                                    obj_sq = null;
                                }
                            }
                            catch (System.Exception ex)
                            {
                                Manager.WriteLog("Error in QUERY 5 - " + ex.Message);
                            }
                        }
                        else
                        {
                            // For one set, FullCatalogBySet is rebuilt with only that set's rows
                            // plus the date and location filters. qryGetLatestBySet, created above
                            // and referring to FullCatalogBySet by name, then groups these
                            // filtered rows.
                            sTable = "FullCatalogBySet";
                            DeleteQuery(sTable);
                            sQuery = "SELECT FullCatalog.* FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID;";
                            // The trailing ';' has to go before a WHERE can be appended. IndexOf
                            // returns its position, which is the length minus one, and Substring
                            // keeps everything before it.
                            addWhere = sQuery.IndexOf(';');
                            if (addWhere == 0)
                            {
                                addWhere = sQuery.Length;
                            }
                            // While sFilterExt is null, the view filters on lngSetID; a non-null
                            // extension filter takes the place of the set filter.
                            if ((sFilterExt != null))
                            {
                                sQuery = sQuery.Substring(0, addWhere) + " WHERE FullCatalog.Extension " + sFilterExt;
                            }
                            else
                            {
                                sQuery = sQuery.Substring(0, addWhere) + " WHERE FullCatalog.SetNameID = " + lngSetID;
                            }
                            if (!(bAllDate))
                            {
                                if (sDateSearch == "Before Date")
                                {
                                    sQuery = sQuery + " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(provider) + "' ";
                                }
                                else
                                {
                                    if (dtFrom.ToString() != null)
                                    {
                                        sQuery = sQuery + " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(provider) + "' ";
                                    }
                                    if (sDateSearch == "Between Dates")
                                    {
                                        if (dtTo.ToString() != null)
                                        {
                                            sQuery = sQuery + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                        }
                                    }
                                    else if (sDateSearch == "On Date")
                                    {
                                        dtTo = dtFrom.AddDays(1);
                                        sQuery = sQuery + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                    }
                                }
                            }

                            if (sBackupLocation != null)
                            {
                                // Here the location test depends on intDBType. MDB uses the Access
                                // function Mid, MSSQL uses Substring, both 1-based with the same
                                // positions as above. Any other type adds no location test.
                                if (intDBType == Manager.eDataBaseType.MDB)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        sQuery = sQuery + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        sQuery = sQuery + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        sQuery = sQuery + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                                else if (intDBType == Manager.eDataBaseType.MSSQL)
                                {
                                    if (sBackupLocation == "Local")
                                    {
                                        sQuery = sQuery + "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Cloud")
                                    {
                                        sQuery = sQuery + "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
                                    }
                                    else if (sBackupLocation == "Server")
                                    {
                                        sQuery = sQuery + "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
                                    }
                                }
                            }


                            try
                            {
                                Manager.WriteLog("QUERY 6 - CREATE VIEW " + sTable + " AS " + sQuery);
                                using (SqlConnection sqlconn = new SqlConnection(this._ConnString))
                                {
                                    SqlCommand obj_sq = new SqlCommand("CREATE VIEW " + sTable + " AS " + sQuery, sqlconn);
                                    sqlconn.Open();
                                    obj_sq.ExecuteNonQuery();
                                    sqlconn.Close();
                                    obj_sq = null;
                                }
                            }
                            catch (System.Exception ex)
                            {
                                Manager.WriteLog("Error in QUERY 6 - " + ex.Message);
                            }

                            // FullCatalogLatestBySet keeps each name's largest-ID row from the
                            // set-filtered FullCatalogBySet, and only if that row has Status 2.
                            // sTable keeps this view's name, which becomes the source of the final
                            // query.
                            sTable = "FullCatalogLatestBySet";
                            DeleteQuery(sTable);
                            sQuery = "SELECT FullCatalogBySet.* From FullCatalogBySet INNER JOIN qryGetLatestBySet ON FullCatalogBySet.ID = qryGetLatestBySet.ID WHERE FullCatalogBySet.Status = 2 ";

                            try
                            {
                                Manager.WriteLog("QUERY 7 - CREATE VIEW " + sTable + " AS " + sQuery);

                                using (SqlConnection sqlconn = new SqlConnection(this._ConnString))
                                {
                                    SqlCommand obj_sq = new SqlCommand("CREATE VIEW " + sTable + " AS " + sQuery, sqlconn);
                                    sqlconn.Open();
                                    obj_sq.ExecuteNonQuery();
                                    sqlconn.Close();
                                    obj_sq = null;
                                }
                            }
                            catch (System.Exception ex)
                            {
                                Manager.WriteLog("Error in QUERY 7 - " + ex.Message);
                            }

                        }
                    }
                    else
                    {

                        // Without bLatestOnly the final query reads FullCatalog directly. The date
                        // and location conditions are collected in strFilterDate, each starting
                        // with AND so they can follow the status test. Concatenation treats the
                        // initial null as empty, so a location condition on its own also works.
                        sTable = "FullCatalog";
                        if (!(bAllDate))
                        {
                            if (sDateSearch == "Before Date")
                            {
                                strFilterDate = " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(provider) + "' ";
                            }
                            else
                            {
                                if (dtFrom.ToString() != null)
                                {
                                    strFilterDate = " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(provider) + "' ";
                                }
                                if (sDateSearch == "Between Dates")
                                {
                                    if (dtTo.ToString() != null)
                                    {
                                        strFilterDate = strFilterDate + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                    }
                                }
                                else if (sDateSearch == "On Date")
                                {
                                    dtTo = dtFrom.AddDays(1);
                                    strFilterDate = strFilterDate + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(provider) + "' ";
                                }
                            }
                        }
                        if (sBackupLocation != null)
                        {
                            if (sBackupLocation == "Local")
                            {
                                strFilterDate = strFilterDate + " And Substring(FullCatalog.BackupLocation,2,1)='1' ";
                            }
                            else if (sBackupLocation == "Cloud")
                            {
                                strFilterDate = strFilterDate + " And Substring(FullCatalog.BackupLocation,3,1)='1' ";
                            }
                            else if (sBackupLocation == "Server")
                            {
                                strFilterDate = strFilterDate + " And Substring(FullCatalog.BackupLocation,1,1)='1' ";
                            }
                            strClause = " AND";
                        }
                    }
                    // These filters are qualified with sTable, so they refer to FullCatalog,
                    // FullCatalogLatest or FullCatalogLatestBySet depending on the branch taken
                    // above.
                    if ((lngSetID != 0))
                    {
                        sFilterSetID = "(" + sTable + ".SetNameID = " + lngSetID + ")";
                    }
                    else
                    {
                        sFilterSetID = null;
                    }
                    if ((sFilterExt != null))
                    {
                        sFilterExt = "(" + sTable + ".Extension " + sFilterExt + ")";
                    }
                    // Each ';'-separated part becomes an OrigName LIKE test, and the tests are
                    // joined with OR. Single quotes are doubled so they stay inside the SQL string
                    // literal. Parts that are empty, "*.*" or "*" add nothing. Asterisks are
                    // removed and the remaining text matches anywhere in the name, e.g.
                    // "*.txt;report" gives Like '%.txt%' OR Like '%report%', and "a*b" gives Like
                    // '%ab%'.
                    string[] x = sMask.Split(';');
                    for (int i = 0; i <= x.Length - 1; i++)
                    {
                        sPart = x[i];
                        sPart = sPart.Replace("'", "''");
                        if (!(sPart == "" | sPart == "*.*" | sPart == "*"))
                        {
                            if (sPart.IndexOf('*') >= 0)
                            {
                                string strfilename;
                                strfilename = sPart.Replace("*", "");
                                if (sFilterMask != null)
                                    sFilterMask = sFilterMask + " OR ";
                                sFilterMask = sFilterMask + "(" + sTable + ".OrigName Like '%" + strfilename + "%')";
                            }
                            else
                            {
                                if (sFilterMask != null)
                                    sFilterMask = sFilterMask + " OR ";
                                sFilterMask = sFilterMask + "(" + sTable + ".OrigName Like '%" + sPart + "%')";
                            }
                        }
                    }
                    // The OR list is wrapped in parentheses so that the AND with the set and
                    // status filters applies to the whole list.
                    if ((sFilterMask != null))
                    {
                        sFilterMask = "(" + sFilterMask + ")";
                    }
                    // Both final query shapes below require Status 2.
                    sFilterStatus = "(" + sTable + ".Status = 2) ";
                    // For all sets the query reads WHERE status, or WHERE (mask AND status) when
                    // the whole sMask is a real pattern, followed by strFilterDate. For example,
                    // sMask "*" with "Cloud" on FullCatalog gives WHERE (FullCatalog.Status = 2)
                    // And Substring(FullCatalog.BackupLocation,3,1)='1'.
                    if (lngSetID == 0)
                    {
                        sQuery = "SELECT " + sTable + ".* from " + sTable;
                        if (sMask == "" | sMask == "*.*" | sMask == "*")
                        {
                            sQuery = sQuery + " WHERE " + sFilterStatus;
                        }
                        else
                        {
                            sQuery = sQuery + " WHERE (" + sFilterMask + " AND " + sFilterStatus + ")";
                        }
                        if ((strFilterDate != null))
                        {
                            sQuery = sQuery + strFilterDate;
                        }
                    }
                    else
                    {
                        // For one set, every filter goes inside one outer pair of parentheses. The
                        // set filter comes first and is non-null here because lngSetID is nonzero.
                        // It is followed by the optional extension and mask filters, the status
                        // filter and strFilterDate.
                        sQuery = "SELECT " + sTable + ".* from " + sTable + " WHERE (";
                        if ((sFilterSetID != null))
                        {
                            sQuery = sQuery + sFilterSetID;
                        }
                        if ((sFilterExt != null))
                        {
                            sQuery = sQuery + " AND " + sFilterExt;
                        }
                        if ((sFilterMask != null))
                        {
                            sQuery = sQuery + " AND " + sFilterMask;
                        }
                        sQuery = sQuery + " AND " + sFilterStatus;
                        if ((strFilterDate != null))
                        {
                            sQuery = sQuery + strFilterDate;
                        }
                        sQuery = sQuery + ") ";
                    }

                    try
                    {
                        Manager.WriteLog("QUERY 8 - " + sQuery);
                        SqlConnection oConn = new SqlConnection(this._ConnString);
                        SqlCommand oCmd = new SqlCommand(sQuery, oConn);
                        oConn.Open();
                        // As in the "-1" path, this reader is opened with CloseConnection, so
                        // closing it also closes oConn.
                        _SqlReader = oCmd.ExecuteReader(CommandBehavior.CloseConnection);
                    }
                    catch (System.Exception ex)
                    {
                        // A failure here leaves _SqlReader null, which get_Million_Data treats as
                        // a reader with no rows.
                        Manager.WriteLog("Error in QUERY 8 - " + ex.Message);
                    }
                }
                catch (System.Exception ex)
                {
                    // Exceptions outside the inner try blocks skip the rest of the rebuild and
                    // also lead to a null return. Examples are DeleteQuery on FullCatalogBySet or
                    // FullCatalogLatestBySet, or the CREATE of qryGetLatest.
                    Manager.WriteLog("Error in RestoreQuery_SQL() - " + ex.Message);
                }
            }
            return _SqlReader;
        }
        #endregion
    }
    #endregion
}
