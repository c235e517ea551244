/*
 * Reads the backup catalog for the restore form: it opens SQL Server connections, returns or
 * queues the catalog rows marked for delete, and looks up long-path records. Every query method
 * branches on Manager.DBType, using OLE DB for MDB databases and SqlClient for MSSQL, and does
 * nothing for any other type. Most methods open their own short-lived connection from the shared
 * _ConnString field. AddMarkedFilestoRestore instead reads through the form's oleDB or sqlConn and
 * closes it afterwards. Failures are logged through Manager.WriteLog and the methods hand back
 * empty results rather than throwing.
 */
using System;
using System.Data;
using System.Text;
using System.Windows.Forms;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.IO;

using Restore.UIControls;

namespace JalriLin
{
    public partial class jalriLin : System.Windows.Forms.Form
    {
        //========Code to Query Database========
	    private SqlConnection getSQLConnection()
	    {
		    // Opens and returns a new SqlConnection that the caller owns and must close, or
		    // returns null if building or opening it fails.
		    try
		    {
			    // The connection string is built once and cached in _ConnString, and later calls
			    // reuse it. If _ConnString was already set elsewhere, sDBServer, sDBUser and the
			    // other settings are not read again. For example, server "srv", database "cat" and
			    // an empty user give "Data Source=srv;Initial Catalog=cat;Integrated
			    // Security=SSPI;MultipleActiveResultSets=true;". MultipleActiveResultSets lets
			    // several readers stay open on one connection at the same time.
			    if (this._ConnString == null)
			    {
				    //if RB is setup to use seperate username/password than Windows Credentials.
				    if (sDBUser != null && sDBUser != "")
					    this._ConnString = "Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";User ID="+ sDBUser +";Password="+ sDBPass + ";MultipleActiveResultSets=true;";	
				    else
					    this._ConnString = "Data Source=" + sDBServer + ";Initial Catalog=" + sDBDatabase + ";Integrated Security=SSPI;MultipleActiveResultSets=true;";				
			    }
			    // Open throws here if the server cannot be reached or the login fails, and the
			    // catch below turns that into a null return.
			    SqlConnection conn = new SqlConnection(_ConnString);
			    conn.Open();
			    return conn;
		    }
		    catch (Exception ex)
		    {
			    // In silent mode the error goes to the log at level 0 instead of a message box, so
			    // no dialog blocks an unattended run.
			    if (bSilentInterface == true)
				    Restore.UIControls.Manager.WriteLog("ERROR in establishing connection to the database " + ex.Message, 0);
			    else
				    MessageBox.Show("ERROR in establishing connection to the database " + ex.Message);
			    // Callers must check for null before using the connection.
			    return null;
		    }
	    }
	    /// <summary>
	    /// Returns every FullCatalog row marked for delete (-1 in Access, 1 in SQL Server). On a
	    /// failed query, or a DBType that is neither OLE DB nor SQL, the DataSet comes back empty
	    /// rather than null and no exception is raised.
	    /// </summary>
	    public DataSet  DeleteQuery()
        {
            // Level 3 is passed to WriteLog for this trace line, while the error lines below pass
            // level 0.
            Manager.WriteLog("CALLING - DeleteQuery()...", 3);
            DataSet dsFiles = new DataSet();
            
            // The query is fixed, so it takes no caller input and does not change between calls.
            string sCatalogquery = "";

                sCatalogquery = "SELECT * FROM FullCatalog WHERE [Delete] = -1 OR [Delete]=1";
            
            Manager.WriteLog("QUERY - " + sCatalogquery);

            // Each branch opens its own connection from _ConnString inside a using block, so it
            // does not depend on the form's oleDB or sqlConn being open.
            if (Manager.DBType == Manager.eDataBaseType.MDB)
            {
                try
                {
                    using (OleDbConnection connection = new OleDbConnection(this._ConnString))
                    {
                        OleDbCommand command = new OleDbCommand(sCatalogquery, connection);
                        connection.Open();
                        OleDbDataAdapter adapter = new OleDbDataAdapter();
                        adapter.SelectCommand = command;
                        // Fill(DataSet) adds the result as a new table, so callers read it as
                        // dsFiles.Tables[0]. If the query fails, no table is added at all.
                        adapter.Fill(dsFiles);
                        connection.Close();
                        adapter = null;
                        command = null;
                    }
                }
                catch (Exception errDelQue)
                {
                    Manager.WriteLog("ERROR in DeleteQuery() - " + errDelQue.Message, 0);
                    // Besides logging, the handler closes the form's shared oleDB connection, so
                    // any caller that relies on oleDB afterwards has to reopen it.
                    oleDB.Close();
                }
            }
            else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
            {
                try
                {

                    using (SqlConnection connection = new SqlConnection(this._ConnString))
                    {
                        SqlCommand command = new SqlCommand(sCatalogquery, connection);
                        connection.Open();
                        SqlDataAdapter adapter = new SqlDataAdapter();
                        adapter.SelectCommand = command;
                        adapter.Fill(dsFiles);
                        connection.Close();
                        adapter = null;
                        command = null;
                    }
                }
                catch (Exception errDelQue)
                {

                    // The SQL branch's handler logs the error and then also closes oleDB, not
                    // sqlConn.
                    Manager.WriteLog("ERROR in DeleteQuery() - " + errDelQue.Message, 0);
                    oleDB.Close();
                }
            }
            // An unknown DBType skips both branches and returns the empty DataSet created above.
            return dsFiles;
        }
        
        /// <summary>
        /// Adds one restore entry for each catalog row marked for delete, newest DateStamp first. It
        /// reads through the form's already open oleDB or sqlConn connection and closes it at the
        /// end, so a later call needs that connection reopened. Errors are only logged. Entries
        /// added before a failing row stay in the restore list, and the remaining rows are skipped.
        /// </summary>
        private void AddMarkedFilestoRestore()
        {
            // Counts the restore entries added during this call. The count lives only in this
            // local variable.
            long lTotalNumFilesInDBQuery = 0;

            Restore.UIControls.cRestore cRestored;

            // Define parameters.
            string sFilename = null, sFileExt, sAtt;
            long lSetNameID, lCatID;
            int lStoreMethod;
            int lEncryptMethod;
            DateTime dDateStamp;
            string sStoreName;
            string sSubFolder = "";
            double lOrigSize, lPrepSize;
            long lPatch;
            // Each per-row variable is assigned on every path before it is used, so no value
            // carries over from one row to the next.
            bool hasLongPath = false;
            string sPlugin;
            string sFile = null;
            string sFullPFolder = null;

            string strTempPatchName = null;
            bool bPatchExists = false;
            string PatchName = null;
            Manager.WriteLog("CALLING AddMarkedFilestoRestore()...");

            if (Manager.DBType == Manager.eDataBaseType.MDB)
            {
                try
                {

                    OleDbDataReader FileRead;

                    OleDbCommand FileCmd = new OleDbCommand();

                    // This runs before the query, so it takes effect even when no rows are marked.
                    GarleVikUI.setTempPathParams(getRefPath(), "");

                    // oleDB must already be open. If it is closed, ExecuteReader throws and the
                    // catch only logs the error.
                    FileCmd.Connection = this.oleDB;
                    // The MDB query reads the Catalog table and matches only Delete = -1. The SQL
                    // branch also accepts 1, and DeleteQuery reads FullCatalog instead.
                    FileCmd.CommandText = "SELECT * From [Catalog] Where Delete =-1 Order By [DateStamp] DESC";

                    Manager.WriteLog("QUERY - " + FileCmd.CommandText);

                    FileRead = FileCmd.ExecuteReader();

                    if (FileRead != null)
                    {
                        if (FileRead.HasRows == true)
                        {
                            while (FileRead.Read())
                            {
                                // Read all record parameters.
                                lCatID = FileRead.GetInt32(FileRead.GetOrdinal("ID"));

                                // Only whether LongPathID is null matters here. The ID that is
                                // read goes into a local variable and is not passed on.
                                if (FileRead.GetValue(FileRead.GetOrdinal("LongPathID")) == DBNull.Value)
                                {
                                    hasLongPath = false;
                                }
                                else
                                {
                                    hasLongPath = true;
                                    long lngLPathID = FileRead.GetInt32(FileRead.GetOrdinal("LongPathID"));
                                }
                                sFilename = FileRead.GetString(FileRead.GetOrdinal("Filename"));

                                // A NULL File column falls back to Filename, so sFile is never
                                // null.
                                if (FileRead.GetValue(FileRead.GetOrdinal("File")) == DBNull.Value)
                                {
                                    sFile = sFilename;
                                }
                                else
                                {
                                    sFile = FileRead.GetString(FileRead.GetOrdinal("File"));
                                }
                                // Filename, Extension, SetNameID, DateStamp and Attributes are
                                // read without null checks. A NULL in any of them throws, which
                                // ends the loop and skips the remaining rows.
                                sFileExt = FileRead.GetString(FileRead.GetOrdinal("Extension"));
                                lSetNameID = FileRead.GetInt32(FileRead.GetOrdinal("SetNameID"));
                                dDateStamp = FileRead.GetDateTime(FileRead.GetOrdinal("DateStamp"));
                                // The stored Attributes text goes through GarleVikUI.DecryptString
                                // before it reaches the restore entry.
                                sAtt = GarleVikUI.DecryptString(FileRead.GetString(FileRead.GetOrdinal("Attributes")));


                                // A NULL StoreMethod is treated as 0.
                                if (FileRead.GetValue(FileRead.GetOrdinal("StoreMethod")) == DBNull.Value)
                                    lStoreMethod = 0;
                                else
                                    lStoreMethod = FileRead.GetInt32(FileRead.GetOrdinal("StoreMethod"));

                                // With method 0, the store name is Filename plus the extension, so
                                // "report" and "docx" give "report.docx". With any other method,
                                // the StoreName column is read without a null check.
                                if (lStoreMethod == 0)
                                {
                                    sStoreName = FileRead.GetString(FileRead.GetOrdinal("Filename")) + "." + sFileExt;
                                }
                                else
                                {
                                    sStoreName = FileRead.GetString(FileRead.GetOrdinal("StoreName"));

                                }

                                //The case of it being null could only be the case when RB installed after files were moved in db.
                                if (FileRead.GetValue(FileRead.GetOrdinal("EncryptMethod")) == DBNull.Value)
                                    lEncryptMethod = 0;
                                else
                                    lEncryptMethod = FileRead.GetInt32(FileRead.GetOrdinal("EncryptMethod"));

                                // Nullable text columns fall back to "" and nullable numeric ones
                                // to 0, so the constructor never receives DBNull.
                                if (FileRead.GetValue(FileRead.GetOrdinal("SubFolder")) == DBNull.Value)
                                    sSubFolder = "";
                                else
                                    sSubFolder = FileRead.GetString(FileRead.GetOrdinal("SubFolder"));

                                // GetDouble does no type conversion, so the OrigSize and PrepSize
                                // columns must hold floating-point values or the read throws.
                                if (FileRead.GetValue(FileRead.GetOrdinal("OrigSize")) == DBNull.Value)
                                    lOrigSize = 0;
                                else
                                    lOrigSize = FileRead.GetDouble(FileRead.GetOrdinal("OrigSize"));

                                if (FileRead.GetValue(FileRead.GetOrdinal("PrepSize")) == DBNull.Value)
                                    lPrepSize = 0;
                                else
                                    lPrepSize = FileRead.GetDouble(FileRead.GetOrdinal("PrepSize"));

                                if (FileRead.GetValue(FileRead.GetOrdinal("Patch")) == DBNull.Value)
                                    lPatch = 0;
                                else
                                    lPatch = FileRead.GetInt32(FileRead.GetOrdinal("Patch"));

                                if (FileRead.GetValue(FileRead.GetOrdinal("Plugin")) == DBNull.Value)
                                    sPlugin = "";
                                else
                                    sPlugin = FileRead.GetString(FileRead.GetOrdinal("Plugin"));


                                if (FileRead.GetValue(FileRead.GetOrdinal("FullPFolder")) == DBNull.Value)
                                    sFullPFolder = "";
                                else
                                    sFullPFolder = FileRead.GetString(FileRead.GetOrdinal("FullPFolder"));


                                // PatchName stays null unless the column holds text. Non-empty
                                // text is placed after AppendBS(getPatchRefPath()), so "a.pat"
                                // becomes that result followed by "a.pat".
                                if (FileRead.GetValue(FileRead.GetOrdinal("PatchName")) == DBNull.Value)
                                {
                                    PatchName = null;
                                }
                                else
                                {
                                    strTempPatchName = FileRead.GetString(FileRead.GetOrdinal("PatchName"));
                                    PatchName = null;

                                    // This branch uses IsNullOrEmpty, so a value of only spaces
                                    // still builds a path. The SQL branch uses IsNullOrWhiteSpace
                                    // and leaves PatchName null for such a value.
                                    if (!string.IsNullOrEmpty(strTempPatchName))
                                        PatchName = GarleVikUI.AppendBS(getPatchRefPath()) + FileRead.GetString(FileRead.GetOrdinal("PatchName"));

                                    // Logs the resolved patch path for each row that has a
                                    // PatchName value. This line appears only in the MDB branch.
                                    Manager.WriteLog("AddMarkedFilestoRestore :" + PatchName);
                                }

                                // The flag is true only when a patch path was built and a file
                                // exists at that path at the moment this row is read.
                                bPatchExists = (string.IsNullOrEmpty(PatchName) != true) && System.IO.File.Exists(PatchName);

                                // Create new Restore object.
                                cRestored = new Restore.UIControls.cRestore(lCatID, sFilename, sFileExt, sSubFolder, lSetNameID, dDateStamp, sAtt, sFilename, lStoreMethod, sStoreName, lEncryptMethod, sPlugin, sFile, lOrigSize, lPrepSize, lPatch, "", false, "", 0);
                                // These four values are set on the entry after construction rather
                                // than through the constructor.
                                cRestored.bPathID = hasLongPath;
                                cRestored.FullPFolder = sFullPFolder;
                                cRestored.PatchName = PatchName;
                                cRestored.bPatchExists = bPatchExists;

                                // Send it to Restore object.
                                GarleVikUI.AddItemToRestore(cRestored);

                                // Counted only after the entry has been handed to
                                // AddItemToRestore.
                                lTotalNumFilesInDBQuery++;
                            }//End Reading Rows.
                            // The reader is closed inside the HasRows branch. When there are no
                            // rows it stays open until the connection closes below.
                            FileRead.Close();

                        }//if we have catalog rows
                    }//if file read != null
                    // This close is reached only when no exception occurs. After an error, oleDB
                    // stays open.
                    oleDB.Close();
                }
                catch (System.Exception errSql)
                {
                    Restore.UIControls.Manager.WriteLog("ERROR in AddMarkedFilestoRestore() - " + errSql.Message);
                }
            }
            else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
            {
                try
                {
                    SqlDataReader FileRead;

                    SqlCommand FileCmd = new SqlCommand();

                    GarleVikUI.setTempPathParams(getRefPath(), "");

                    // sqlConn must already be open, just as oleDB must be in the MDB branch.
                    FileCmd.Connection = this.sqlConn;
                    // Accepts both -1 and 1 as the delete mark, matching the filter in
                    // DeleteQuery.
                    FileCmd.CommandText = "SELECT * From [Catalog] Where ([Delete]=-1 OR [Delete]=1) Order By [DateStamp] DESC";

                    Manager.WriteLog("QUERY - " + FileCmd.CommandText);

                    FileRead = FileCmd.ExecuteReader();

                    if (FileRead != null)
                    {
                        if (FileRead.HasRows == true)
                        {
                            while (FileRead.Read())
                            {
                                // Read all record parameters.
                                lCatID = FileRead.GetInt32(FileRead.GetOrdinal("ID"));
                                // The steps from here to the end of the loop mirror the MDB
                                // branch, except for the PatchName check and logging noted below.
                                if (FileRead.GetValue(FileRead.GetOrdinal("LongPathID")) == DBNull.Value)
                                {
                                    hasLongPath = false;
                                }
                                else
                                {
                                    hasLongPath = true;
                                    long lngLPathID = FileRead.GetInt32(FileRead.GetOrdinal("LongPathID"));
                                }
                                sFilename = FileRead.GetString(FileRead.GetOrdinal("Filename"));



                                if (FileRead.GetValue(FileRead.GetOrdinal("File")) == DBNull.Value)
                                {
                                    sFile = sFilename;
                                }
                                else
                                {
                                    sFile = FileRead.GetString(FileRead.GetOrdinal("File"));
                                }
                                sFileExt = FileRead.GetString(FileRead.GetOrdinal("Extension"));
                                lSetNameID = FileRead.GetInt32(FileRead.GetOrdinal("SetNameID"));
                                dDateStamp = FileRead.GetDateTime(FileRead.GetOrdinal("DateStamp"));
                                sAtt = GarleVikUI.DecryptString(FileRead.GetString(FileRead.GetOrdinal("Attributes")));


                                if (FileRead.GetValue(FileRead.GetOrdinal("StoreMethod")) == DBNull.Value)
                                    lStoreMethod = 0;
                                else
                                    lStoreMethod = FileRead.GetInt32(FileRead.GetOrdinal("StoreMethod"));

                                if (lStoreMethod == 0)
                                {
                                    sStoreName = FileRead.GetString(FileRead.GetOrdinal("Filename")) + "." + sFileExt;
                                }
                                else
                                {
                                    sStoreName = FileRead.GetString(FileRead.GetOrdinal("StoreName"));

                                }

                                //The case of it being null could only be the case when RB installed after files were moved in db.
                                if (FileRead.GetValue(FileRead.GetOrdinal("EncryptMethod")) == DBNull.Value)
                                    lEncryptMethod = 0;
                                else
                                    lEncryptMethod = FileRead.GetInt32(FileRead.GetOrdinal("EncryptMethod"));

                                if (FileRead.GetValue(FileRead.GetOrdinal("SubFolder")) == DBNull.Value)
                                    sSubFolder = "";
                                else
                                    sSubFolder = FileRead.GetString(FileRead.GetOrdinal("SubFolder"));

                                if (FileRead.GetValue(FileRead.GetOrdinal("OrigSize")) == DBNull.Value)
                                    lOrigSize = 0;
                                else
                                    lOrigSize = FileRead.GetDouble(FileRead.GetOrdinal("OrigSize"));

                                if (FileRead.GetValue(FileRead.GetOrdinal("PrepSize")) == DBNull.Value)
                                    lPrepSize = 0;
                                else
                                    lPrepSize = FileRead.GetDouble(FileRead.GetOrdinal("PrepSize"));

                                if (FileRead.GetValue(FileRead.GetOrdinal("Patch")) == DBNull.Value)
                                    lPatch = 0;
                                else
                                    lPatch = FileRead.GetInt32(FileRead.GetOrdinal("Patch"));

                                if (FileRead.GetValue(FileRead.GetOrdinal("Plugin")) == DBNull.Value)
                                    sPlugin = "";
                                else
                                    sPlugin = FileRead.GetString(FileRead.GetOrdinal("Plugin"));

                                if (FileRead.GetValue(FileRead.GetOrdinal("FullPFolder")) == DBNull.Value)
                                    sFullPFolder = "";
                                else
                                    sFullPFolder = FileRead.GetString(FileRead.GetOrdinal("FullPFolder"));


                                if (FileRead.GetValue(FileRead.GetOrdinal("PatchName")) == DBNull.Value)
                                {
                                    PatchName = null;
                                }
                                else
                                {
                                    strTempPatchName = FileRead.GetString(FileRead.GetOrdinal("PatchName"));
                                    PatchName = null;

                                    // IsNullOrWhiteSpace treats a PatchName of only spaces as
                                    // absent.
                                    if (!string.IsNullOrWhiteSpace(strTempPatchName))
                                        PatchName = GarleVikUI.AppendBS(getPatchRefPath()) + FileRead.GetString(FileRead.GetOrdinal("PatchName"));

                                }
                                // Existence is checked on disk for each row, so a patch file
                                // removed after the scan is reported as missing.
                                bPatchExists = (string.IsNullOrEmpty(PatchName) != true) && System.IO.File.Exists(PatchName);

                                // Create new Restore object.
                                cRestored = new Restore.UIControls.cRestore(lCatID, sFilename, sFileExt, sSubFolder, lSetNameID, dDateStamp, sAtt, sFilename, lStoreMethod, sStoreName, lEncryptMethod, sPlugin, sFile, lOrigSize, lPrepSize, lPatch, "", false, "", 0);
                                cRestored.bPathID = hasLongPath;
                                cRestored.FullPFolder = sFullPFolder;
                                cRestored.PatchName = PatchName;
                                cRestored.bPatchExists = bPatchExists;

                                // Send it to Restore object.
                                GarleVikUI.AddItemToRestore(cRestored);

                                lTotalNumFilesInDBQuery++;
                            }//End Reading Rows.
                            FileRead.Close();

                        }//if we have catalog rows
                    }//if file read != null
                    // Closing sqlConn here means the next call that relies on sqlConn needs it
                    // reopened first.
                    sqlConn.Close();
                }
                catch (System.Exception errSql)
                {
                    Restore.UIControls.Manager.WriteLog("ERROR in AddMarkedFilestoRestore() - " + errSql.Message);
                }
            }
        }

	    /// <summary>
	    /// Returns true only when every character is a digit, a comma or a space. Null and "" pass,
	    /// and so does "12, 7", while "1;2" fails. Only single characters are checked, not the
	    /// overall shape of the list.
	    /// </summary>
	    private static bool IsIdList(string value)
	    {
		    // A null value passes the check.
		    if (value == null)
			    return true;
		    foreach (char ch in value)
		    {
			    if ((ch < '0' || ch > '9') && ch != ',' && ch != ' ')
				    return false;
		    }
		    return true;
	    }

	    /// <summary>
	    /// Fills the form field dsLongPaths with Catalog rows joined to LongPaths256 on LPathID
	    /// where LPathID is greater than 0. An empty sSetIDs or sCatIDs drops the matching filter.
	    /// </summary>
	    private void GetLongPaths(string sSetIDs, string sCatIDs)
	    {
		    Manager.WriteLog("CALLING GetLongPaths()...");
		    string sLPquery = "";

		    try
		    {
			    // Both lists are spliced straight into the SQL text, so any value with other
			    // characters is rejected here. An early return leaves dsLongPaths as it was.
			    if (!IsIdList(sSetIDs) || !IsIdList(sCatIDs))
			    {
				    Manager.WriteLog("ERROR in GetLongPaths() - invalid ID list");
				    return;
			    }

			    // Four query shapes follow. For example, sSetIDs "3" and sCatIDs "10,11" add "And
			    // Cat.SetNameID = 3 And Cat.ID in (10,11)".
			    if (sSetIDs == "")
			    {
				    if (sCatIDs == "")
					    sLPquery = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID Where Cat.LPathID > 0";
				    else
					    sLPquery = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID Where Cat.LPathID > 0 And Cat.ID in (" + sCatIDs + ")";
			    }
			    else
			    {
				    // sSetIDs is compared with "=", so it has to be a single number. Only sCatIDs
				    // goes inside an IN list.
				    if (sCatIDs == "")
					    sLPquery = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID Where Cat.LPathID > 0 And Cat.SetNameID = " + sSetIDs;
				    else
					    sLPquery = "Select Cat.LPathID, SourceFolder, SourceFile, DestFolder, DestFile, [File], StoreName, SubFolder, Cat.ID from [Catalog] Cat INNER JOIN LongPaths256 LP On Cat.LPathID = LP.LPathID Where Cat.LPathID > 0 And Cat.SetNameID = " + sSetIDs + " And Cat.ID in (" + sCatIDs + ")";
			    }

			    Manager.WriteLog("QUERY - " + sLPquery);


			    // A new table replaces the old one before the query runs, so a failed query leaves
			    // dsLongPaths empty, not stale.
			    dsLongPaths = new DataTable();

			    if (Manager.DBType == Manager.eDataBaseType.MDB)
			    {
				    try
				    {

					    using (OleDbConnection connection = new OleDbConnection(this._ConnString))
					    {
						    OleDbCommand command = new OleDbCommand(sLPquery, connection);
						    connection.Open();
						    OleDbDataAdapter adapter = new OleDbDataAdapter();
						    adapter.SelectCommand = command;
						    // Fill(DataTable) loads the joined columns, LPathID, source and
						    // destination names, File, StoreName, SubFolder and ID, into
						    // dsLongPaths.
						    adapter.Fill(dsLongPaths);
						    connection.Close();
						    adapter = null;
						    command = null;
						    // The row count is logged only in the MDB branch.
						    Manager.WriteLog(dsLongPaths.Rows.Count.ToString());
					    }
				    }
				    catch (Exception errDelQue)
				    {
					    // The error is logged and dsLongPaths keeps the empty table created above.
					    Manager.WriteLog("ERROR in GetLongPaths() - " + errDelQue.Message);
				    }
			    }
			    else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
			    {
				    try
				    {

					    using (SqlConnection connection = new SqlConnection(this._ConnString))
					    {
						    SqlCommand command = new SqlCommand(sLPquery, connection);
						    connection.Open();
						    SqlDataAdapter adapter = new SqlDataAdapter();
						    adapter.SelectCommand = command;
						    adapter.Fill(dsLongPaths);
						    connection.Close();
						    adapter = null;
						    command = null;
					    }
				    }
				    catch (Exception errDelQue)
				    {

					    Manager.WriteLog("ERROR in GetLongPaths() - " + errDelQue.Message);
				    }
			    }
		    }
		    catch (Exception errExec)
		    {
			    // This outer handler catches anything thrown outside the inner handlers, such as
			    // an exception from the logging call before the query.
			    Manager.WriteLog("ERROR in GetLongPaths() - " + errExec.Message);
		    }
	    }
	    /// <summary>
	    /// Returns the LongPath and File values joined from LONGPATHS for one catalog ID. This
	    /// table and its LongPathID/PathID join differ from the LongPaths256 and LPathID used by
	    /// GetLongPaths.
	    /// </summary>
	    private DataTable GetLongPathFile(long CatID)
	    {

		    // CatID is a long, so only a number can be placed in the SQL text. An ID with no long
		    // path or no matching row gives an empty table.
		    string sQuery = "SELECT L.[LongPath],C.[File] FROM LONGPATHS L  Inner JOIN  [CATALOG] C ON C.LongPathID = L.PathID WHERE C.ID =" + CatID;

		    Restore.UIControls.Manager.WriteLog("GetLongPathFile Query - " + sQuery);
		    // The table is created before the query, so the caller always gets a non-null
		    // DataTable.
		    DataTable dLps = new DataTable();
		    try
		    {

			    if (Restore.UIControls.Manager.DBType == Manager.eDataBaseType.MDB)
			    {
				    try
				    {

					    using (OleDbConnection connection = new OleDbConnection(this._ConnString))
					    {
						    OleDbCommand command = new OleDbCommand(sQuery, connection);
						    connection.Open();
						    OleDbDataAdapter adapter = new OleDbDataAdapter();
						    adapter.SelectCommand = command;
						    adapter.Fill(dLps);
						    connection.Close();
						    adapter = null;
						    command = null;
					    }
				    }
				    catch (Exception errExec)
				    {
					    // Query errors are logged and the empty or partly filled table is still
					    // returned.
					    Restore.UIControls.Manager.WriteLog("ERROR in GetLongPathFile() - " + errExec.Message);
				    }
			    }
			    else if (Restore.UIControls.Manager.DBType == Manager.eDataBaseType.MSSQL)
			    {
				    try
				    {

					    using (SqlConnection connection = new SqlConnection(this._ConnString))
					    {
						    SqlCommand command = new SqlCommand(sQuery, connection);
						    connection.Open();
						    SqlDataAdapter adapter = new SqlDataAdapter();

						    adapter.SelectCommand = command;
						    adapter.Fill(dLps);

						    connection.Close();
						    adapter = null;
						    command = null;
					    }
				    }
				    catch (Exception errMD5)
				    {
					    // The SQL branch handles a failed query the same way, logging it and
					    // returning the table.
					    Restore.UIControls.Manager.WriteLog("ERROR in GetLongPathFile() - " + errMD5.Message);
				    }
			    }
		    }
		    catch (Exception)
		    {
			    // The inner handlers already catch query errors, so only an exception thrown
			    // outside them, such as one from a DBType lookup, reaches this rethrow.
			    throw;
		    }
		    // An unknown DBType skips both branches and returns the empty table.
		    return dLps;
	    }
    }
}
