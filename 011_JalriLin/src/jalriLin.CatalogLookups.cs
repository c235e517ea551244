/*
 * Reads and updates the backup catalog database for the restore form. It uses OleDb when
 * Restore.UIControls.Manager.DBType is MDB, SqlClient when it is MSSQL, and runs no query for any
 * other value. Most methods open their own connection from _ConnString for each call, run one
 * statement, then close it. ResetMarkedFiles instead uses the form's oleDB and sqlConn fields, and
 * PopulateRestore runs its follow-up queries on the connection returned by getConnection().
 * Failures are caught and turned into a fallback return value instead of being rethrown.
 * PopulateRestore turns one catalog row into a cRestore, finds the base entry of a patch and
 * checks on disk whether the base patch file named in the Patch table exists.
 */
using System;
using System.Collections;
using System.Runtime.CompilerServices;
using System.Text;
using System.IO;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Data.OleDb;



namespace JalriLin
{
    public partial class jalriLin : Form
    {
        /// <summary>
        /// Returns the BackupLoc column of the Schedules table. Each row read overwrites bkupLoc,
        /// so with several rows the last one the reader returns wins. With no rows, or a DBType
        /// that is neither MDB nor MSSQL, the initial null comes back. Any exception, including
        /// GetString on a NULL column, gives an empty string instead, so callers have to handle
        /// both null and empty.
        /// </summary>
        private String getBackupLoc()
        {
            // Every lookup in this file logs its own name and then its query text before running,
            // so the log shows which query was attempted even when it fails.
            Restore.UIControls.Manager.WriteLog("CALLING getBackupLoc()...");

            String bkupLoc = null;
            String strQuery = "";

            strQuery = "Select [BackupLoc] FROM Schedules";

            Restore.UIControls.Manager.WriteLog("QUERY - " + strQuery);

            // The inner catches handle database failures. The outer catch covers anything thrown
            // outside them, such as by the DBType check or by a logging call inside an inner
            // catch, and sets the same fallback.
            try
            {
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        // The using block disposes the connection even when Open or the read
                        // throws. Control then passes to the catch below with the connection
                        // already released.
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {

                            OleDbCommand cmd = new OleDbCommand(strQuery, conn);

                            conn.Open();
                            OleDbDataReader odrReader = cmd.ExecuteReader();
                            while (odrReader.Read())
                            {
                                bkupLoc = odrReader.GetString(0);
                            }

                            // The reader is closed before the connection, because a connection
                            // with an open reader cannot be reused. The using block would also
                            // close the connection on exit.
                            odrReader.Close();

                            conn.Close();

                            odrReader = null;
                            cmd = null;
                        }
                    }
                    catch (System.Exception exc)
                    {
                        bkupLoc = "";
                        Restore.UIControls.Manager.WriteLog("ERROR in getBackupLoc() - " + exc.Message);
                    }

                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    // The SqlClient branch repeats the OleDb branch step for step; only the
                    // provider classes differ, so a change to one branch normally has to be made
                    // in the other too.
                    try
                    {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {

                            SqlCommand cmd = new SqlCommand(strQuery, conn);

                            conn.Open();
                            SqlDataReader sdrReader = cmd.ExecuteReader();
                            while (sdrReader.Read())
                            {
                                bkupLoc = sdrReader.GetString(0);
                            }

                            sdrReader.Close();

                            conn.Close();

                            sdrReader = null;
                            cmd = null;

                        }
                    }
                    catch (System.Exception exc)
                    {
                        bkupLoc = "";
                        Restore.UIControls.Manager.WriteLog("ERROR in getBackupLoc() - " + exc.Message);
                    }

                }
            }
            catch (System.Exception exc)
            {
                bkupLoc = "";
                Restore.UIControls.Manager.WriteLog("ERROR in getBackupLoc() - " + exc.Message);
            }

            return bkupLoc;
        }

        /// <summary>
        /// Returns the TempPath column of Preferences, with the last row winning as in
        /// getBackupLoc. Unlike getBackupLoc, every error path returns the fixed path
        /// C:\Temp\Rbackup instead of an empty string. No rows, or an unrecognised DBType, still
        /// return null.
        /// </summary>
        private string getRefPath()
        {
            Restore.UIControls.Manager.WriteLog("CALLING getRefPath()...");

            String refLoc = null;
            String strQuery = "";

            strQuery = "Select TempPath FROM Preferences";

            Restore.UIControls.Manager.WriteLog("QUERY - " + strQuery);

            try
            {
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {

                            OleDbCommand cmd = new OleDbCommand(strQuery, conn);

                            conn.Open();
                            OleDbDataReader odrReader = cmd.ExecuteReader();
                            while (odrReader.Read())
                            {
                                refLoc = odrReader.GetString(0);
                            }

                            odrReader.Close();

                            conn.Close();

                            odrReader = null;
                            cmd = null;
                        }
                    }
                    catch (System.Exception exc)
                    {
                        refLoc = "C:\\Temp\\Rbackup";
                        Restore.UIControls.Manager.WriteLog("ERROR in getRefPath() - " + exc.Message);
                    }

                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {

                            SqlCommand cmd = new SqlCommand(strQuery, conn);

                            conn.Open();
                            SqlDataReader sdrReader = cmd.ExecuteReader();
                            while (sdrReader.Read())
                            {
                                refLoc = sdrReader.GetString(0);
                            }

                            sdrReader.Close();

                            conn.Close();

                            sdrReader = null;
                            cmd = null;

                        }
                    }
                    catch (System.Exception exc)
                    {
                        refLoc = "C:\\Temp\\Rbackup";
                        Restore.UIControls.Manager.WriteLog("ERROR in getRefPath() - " + exc.Message);
                    }

                }
            }
            catch (System.Exception exc)
            {
                refLoc = "C:\\Temp\\Rbackup";
                Restore.UIControls.Manager.WriteLog("ERROR in getRefPath() - " + exc.Message);
            }

            return refLoc;
        }

        /// <summary>
        /// With bLeast true this reads the earliest StartTimeStamp in BackupAudit; with false, the
        /// latest DateStamp. These are two different columns. An aggregate query always yields one
        /// row, so on an empty table that row holds NULL, GetDateTime throws, and the catch returns
        /// DateTime.Now. An unrecognised DBType returns the default DateTime, year 1.
        /// </summary>
        private DateTime getBackupDate(bool bLeast)
        {
            Restore.UIControls.Manager.WriteLog("CALLING getBackupDate()...");

            DateTime bkupDate = new DateTime();
            String strQuery = "";

            if (bLeast)
                strQuery = "Select Min(StartTimeStamp) FROM BackupAudit";
            else
                strQuery = "Select Max(DateStamp) FROM BackupAudit";

            Restore.UIControls.Manager.WriteLog("QUERY - " + strQuery);

            try
            {
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {

                            OleDbCommand cmd = new OleDbCommand(strQuery, conn);

                            conn.Open();
                            OleDbDataReader odrReader = cmd.ExecuteReader();
                            while (odrReader.Read())
                            {
                                bkupDate = odrReader.GetDateTime(0);
                            }

                            odrReader.Close();

                            conn.Close();

                            odrReader = null;
                            cmd = null;
                        }
                    }
                    catch (System.Exception exc)
                    {
                        Restore.UIControls.Manager.WriteLog("ERROR in getBackupDate() - " + exc.Message);
                        bkupDate = DateTime.Now;
                    }

                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {

                            SqlCommand cmd = new SqlCommand(strQuery, conn);

                            conn.Open();
                            SqlDataReader sdrReader = cmd.ExecuteReader();
                            while (sdrReader.Read())
                            {
                                bkupDate = sdrReader.GetDateTime(0);
                            }

                            sdrReader.Close();

                            conn.Close();

                            sdrReader = null;
                            cmd = null;

                        }
                    }
                    catch (System.Exception exc)
                    {
                        Restore.UIControls.Manager.WriteLog("ERROR in getBackupDate() - " + exc.Message);
                        bkupDate = DateTime.Now;
                    }

                }
            }
            catch (System.Exception exc)
            {
                Restore.UIControls.Manager.WriteLog("ERROR in getBackupDate() - " + exc.Message);
                bkupDate = DateTime.Now;
            }

            return bkupDate;
        }

        /// <summary>
        /// Reports whether any Catalog row has [Delete] equal to -1 or 1. Only HasRows is consulted
        /// and no row is actually read, so a single matching row is enough for true. Errors and an
        /// unrecognised DBType also give false.
        /// </summary>
        private bool MarkedForRestore()
        {
            Restore.UIControls.Manager.WriteLog("CALLING MarkedForRestore()...");

            Boolean blnMarked = false;
            String strQuery = "";

            try
            {

                strQuery = "SELECT Filename From [Catalog] Where [Delete] = -1 OR [Delete]=1";

                Restore.UIControls.Manager.WriteLog("QUERY - " + strQuery);

                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {

                            OleDbCommand cmd = new OleDbCommand(strQuery, conn);

                            conn.Open();

                            OleDbDataReader odrReader = cmd.ExecuteReader();

                            if (odrReader.HasRows)
                                blnMarked = true;

                            odrReader.Close();

                            conn.Close();
                            odrReader = null;
                            cmd = null;
                        }
                    }
                    catch (System.Exception exc)
                    {
                        blnMarked = false;
                        Restore.UIControls.Manager.WriteLog("ERROR in MarkedForRestore() - " + exc.Message);
                    }
                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {

                            SqlCommand cmd = new SqlCommand(strQuery, conn);

                            conn.Open();

                            SqlDataReader sdrReader = cmd.ExecuteReader();

                            if (sdrReader.HasRows)
                                blnMarked = true;

                            sdrReader.Close();

                            conn.Close();
                            sdrReader = null;
                            cmd = null;

                        }
                    }
                    catch (System.Exception exc)
                    {
                        blnMarked = false;
                        Restore.UIControls.Manager.WriteLog("ERROR in MarkedForRestore() - " + exc.Message);
                    }

                }
            }
            catch (System.Exception exc)
            {
                blnMarked = false;
                Restore.UIControls.Manager.WriteLog("ERROR in MarkedForRestore() - " + exc.Message);

            }

            return blnMarked;

        }

        /// <summary>
        /// Sets [Delete] back to 0 on every Catalog row where it is -1 or 1, the same rows
        /// MarkedForRestore detects. No connection is opened here: the statement runs on the form's
        /// oleDB or sqlConn, which ExecuteNonQuery needs to be open already. True means the
        /// statement ran, whether it changed no rows or many. On failure that shared connection is
        /// closed and false is returned with no log entry.
        /// </summary>
        private Boolean ResetMarkedFiles()
        {
            Restore.UIControls.Manager.WriteLog("CALLING ResetMarkedFiles()...");

            Boolean blnReset = false;
            String strQuery = "";

            strQuery = "UPDATE [Catalog] Set [Delete] = 0 Where [Delete] = -1 OR [Delete]=1";

            Restore.UIControls.Manager.WriteLog("QUERY - " + strQuery);

            try
            {
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    OleDbCommand oleCmd = new OleDbCommand();

                    try
                    {

                        // Because the command is bound to the shared field, this call depends on
                        // whatever opened oleDB earlier. After a failure the catch leaves oleDB
                        // closed for any later user of that field.
                        oleCmd.Connection = oleDB;
                        oleCmd.CommandText = strQuery;

                        oleCmd.ExecuteNonQuery();

                        blnReset = true;

                    }
                    catch (System.Exception exc)
                    {

                        oleDB.Close();
                        oleCmd = null;
                        blnReset = false;
                    }
                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    SqlCommand sqlCmd = new SqlCommand();

                    try
                    {
                        // The same shared-connection rule applies to sqlConn in the SqlClient
                        // branch.
                        sqlCmd.Connection = sqlConn;
                        sqlCmd.CommandText = strQuery;

                        sqlCmd.ExecuteNonQuery();

                        blnReset = true;
                    }
                    catch (System.Exception exc)
                    {

                        sqlConn.Close();
                        sqlCmd = null;
                        blnReset = false;

                    }
                }
            }
            catch (System.Exception exc)
            {
                blnReset = false;
            }

            return blnReset;

        }

        /// <summary>
        /// Clears the [Delete] flag of the Catalog row whose ID is lngFileID, using a connection of
        /// its own. For example, 42 gives the text ... Where [ID] = 42. True is returned once
        /// ExecuteNonQuery completes, even if no row has that ID. Any exception gives false without
        /// a log entry.
        /// </summary>
        private Boolean ResetMarkedFile(long lngFileID)
        {

            Restore.UIControls.Manager.WriteLog("CALLING ResetMarkedFile()...");

            Boolean blnReset = false;
            String strQuery = "";

            try
            {

                strQuery = "UPDATE [Catalog] Set [Delete] = 0 Where [ID] = " + lngFileID;

                Restore.UIControls.Manager.WriteLog("QUERY - " + strQuery);


                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {

                            OleDbCommand cmd = new OleDbCommand(strQuery, conn);

                            conn.Open();
                            cmd.ExecuteNonQuery();
                            blnReset = true;
                            conn.Close();
                            cmd = null;

                            blnReset = true;
                        }
                    }
                    catch (System.Exception exc)
                    {
                        blnReset = false;
                    }
                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {

                            SqlCommand cmd = new SqlCommand(strQuery, conn);

                            conn.Open();
                            cmd.ExecuteNonQuery();

                            blnReset = true;

                            conn.Close();
                            cmd = null;

                            blnReset = true;
                        }
                    }
                    catch (System.Exception exc)
                    {
                        blnReset = false;
                    }
                }

            }
            catch (System.Exception exc)
            {
                blnReset = false;
            }

            return blnReset;
        }

        /// <summary>
        /// Returns the NAME values of SetNames sorted by name, as the raw objects from GetValue, so
        /// a NULL name is added as DBNull.Value instead of being skipped. The list exists before
        /// the query runs: a failure part way through returns the names read so far, and a failure
        /// before reading returns an empty list, never null.
        /// </summary>
        private System.Collections.ArrayList getBackupsets()
        {
            Restore.UIControls.Manager.WriteLog("CALLING getBackupsets()...");

            System.Collections.ArrayList backupsets = new System.Collections.ArrayList();
            String strQuery = "Select [NAME] FROM SetNames ORDER BY [NAME]";

            Restore.UIControls.Manager.WriteLog("QUERY - " + strQuery);

            try
            {
                if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        using (OleDbConnection conn = new OleDbConnection(_ConnString))
                        {

                            OleDbCommand cmd = new OleDbCommand(strQuery, conn);

                            conn.Open();
                            OleDbDataReader odrReader = odrReader = cmd.ExecuteReader();
                            while (odrReader.Read())
                            {
                                backupsets.Add(odrReader.GetValue(0));
                            }

                            odrReader.Close();

                            conn.Close();

                            odrReader = null;
                            cmd = null;
                        }
                    }
                    catch (System.Exception exc)
                    {
                        Restore.UIControls.Manager.WriteLog("ERROR in getBackupsets() - " + exc.Message);
                    }

                }
                else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection conn = new SqlConnection(_ConnString))
                        {

                            SqlCommand cmd = new SqlCommand(strQuery, conn);

                            conn.Open();
                            SqlDataReader sdrReader = cmd.ExecuteReader();
                            while (sdrReader.Read())
                            {
                                backupsets.Add(sdrReader.GetValue(0));
                            }

                            sdrReader.Close();

                            conn.Close();

                            sdrReader = null;
                            cmd = null;

                        }
                    }
                    catch (System.Exception exc)
                    {
                        Restore.UIControls.Manager.WriteLog("ERROR in getBackupsets() - " + exc.Message);
                    }

                }
            }
            catch (System.Exception exc)
            {
                Restore.UIControls.Manager.WriteLog("ERROR in getBackupsets() - " + exc.Message);
            }

            return backupsets;

        }

        /// <summary>
        /// Builds a cRestore from the row oleReader is currently on, so the caller must already
        /// have called Read and got true. The method closes oleReader after copying its columns,
        /// and the caller cannot read further rows from it. It returns null for an Active Directory
        /// entry when GarleVikUI.hasActDir reports this machine. It shows a message box and returns
        /// an empty cRestore on any exception, so callers see three kinds of result.
        /// </summary>
        private Restore.UIControls.cRestore PopulateRestore(OleDbDataReader oleReader)
        {
            Restore.UIControls.Manager.WriteLog("CALLING PopulateRestore(oledb)...");
            string strFileName;
            long lngFileID;
            long lngSetNameID;
            DateTime dateFileStamp;
            string strFileAttrs;
            int intStorMethod;
            string strStorFile;
            int intEncrMethod;
            string strPlugin;
            string strExt;
            double lngPrepSize;
            double lngOrigSize;
            string strSubFolder;
            string strFile;
            long lngPatch;
            // The base-entry locals start as null, 0 or default and keep those values unless the
            // patch 2 search finds a base row; AddBaseInfo receives them either way.
            string strBaseFileName = null;
            string strBaseExt = null;
            long lngPatchID = 0;
            long lngBaseSetID = 0;
            DateTime dtBaseFileFileDate = new DateTime();
            string strBaseFileAttrs = null;
            int intBaseFileStorMethod = 0;
            string strBaseStoreFile = null;
            int intBaseEncrMethod = 0;
            string strBaseFileSubFolder = null;
            double dblBaseFileOrigSize = 0;
            double dblBaseFilePrepSize = 0;
            string superBasePath = null;
            string strFirstFolder = null;
            string strFilePath = null;
            string strQry = null;
            long lngLongPathID = 0;
            Boolean blnBaseExists = false;
            Boolean blnIsSuperBase = false;
            Boolean blnLongPath = false;
            string superBasePluginVersion = "";
            long lngPathID;
            OleDbCommand oleCmd = new OleDbCommand();
            // Follow-up lookups share this command, or a fresh one on the same connection while a
            // base reader is open, so its Parameters are cleared before each new query text so
            // that one query's values never carry into the next.
            oleCmd.Connection = getConnection();


            try
            {


                // The ID is read with GetInt32 and widened to long. The same ID later limits patch
                // 2 searches to rows with a smaller ID, and for patch 1 it is matched against
                // Patch.CatalogID.
                lngFileID = oleReader.GetInt32(oleReader.GetOrdinal("ID"));

                // A non-NULL LongPathID makes the patch 2 searches match candidate rows by
                // LongPathID instead of by Filename.
                if (oleReader.GetValue(oleReader.GetOrdinal("LongPathID")) == System.DBNull.Value)
                {
                    blnLongPath = false;
                }
                else
                {
                    blnLongPath = true;
                    lngLongPathID = oleReader.GetInt32(oleReader.GetOrdinal("LongPathID"));
                }

                // OrigName, not the Filename column, is the value later compared with
                // Catalog.Filename and Patch.FileName in the follow-up lookups.
                strFileName = oleReader.GetString(oleReader.GetOrdinal("OrigName"));


                strFile = oleReader.GetString(oleReader.GetOrdinal("File"));
                strExt = oleReader.GetString(oleReader.GetOrdinal("Extension"));
                lngSetNameID = oleReader.GetInt32(oleReader.GetOrdinal("SetNameID"));
                dateFileStamp = oleReader.GetDateTime(oleReader.GetOrdinal("DateStamp"));
                // Attributes pass through GarleVikUI.DecryptString before use. A NULL Attributes
                // value makes GetString throw and ends in the catch at the bottom of the method.
                strFileAttrs = GarleVikUI.DecryptString(oleReader.GetString(oleReader.GetOrdinal("Attributes")));
                // A NULL StoreMethod counts as 0, which selects the name built from the Filename
                // column below.
                if (oleReader.GetValue(oleReader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                {
                    intStorMethod = 0;
                }
                else
                {
                    intStorMethod = oleReader.GetInt32(oleReader.GetOrdinal("StoreMethod"));
                }
                // Method 0 uses the Filename column plus the extension: Filename report and
                // Extension doc give report.doc. Any other method uses the StoreName column as it
                // stands.
                if (intStorMethod == 0L)
                {
                    strStorFile = oleReader.GetString(oleReader.GetOrdinal("Filename")) + "." + strExt;
                }
                else
                {
                    strStorFile = oleReader.GetString(oleReader.GetOrdinal("StoreName"));
                }
                // NULL EncryptMethod, SubFolder, Patch, Plugin and FullPFolder values each fall
                // back to 0 or an empty string, so later comparisons never see DBNull.
                if (oleReader.GetValue(oleReader.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                {
                    intEncrMethod = 0;
                }
                else
                {
                    intEncrMethod = oleReader.GetInt32(oleReader.GetOrdinal("EncryptMethod"));
                }
                if (oleReader.GetValue(oleReader.GetOrdinal("SubFolder")) == System.DBNull.Value)
                {
                    strSubFolder = "";
                }
                else
                {
                    strSubFolder = oleReader.GetString(oleReader.GetOrdinal("SubFolder"));
                }
                if (oleReader["OrigSize"] == null | oleReader["OrigSize"] == DBNull.Value)
                {
                    lngOrigSize = 0;
                }
                else
                {
                    lngOrigSize = Convert.ToDouble(oleReader["OrigSize"]);
                }
                if (oleReader["PrepSize"] == null | oleReader["PrepSize"] == DBNull.Value)
                {
                    lngPrepSize = 0;
                }
                else
                {
                    lngPrepSize = Convert.ToDouble(oleReader["PrepSize"]);
                }

                // Patch chooses the follow-up path. Value 1 looks for this entry's own row in the
                // Patch table. Value 2 searches Catalog for an earlier Patch = 1 entry. Any other
                // value, including NULL read as 0, skips both.
                if (oleReader.GetValue(oleReader.GetOrdinal("Patch")) == System.DBNull.Value)
                {
                    lngPatch = 0;
                }
                else
                {
                    lngPatch = oleReader.GetInt32(oleReader.GetOrdinal("Patch"));
                }


                // Plugin is compared as exact text near the end to choose the Active Directory or
                // SQL Server handling; an empty value matches neither.
                if (oleReader.GetValue(oleReader.GetOrdinal("Plugin")) == System.DBNull.Value)
                {
                    strPlugin = "";
                }
                else
                {
                    strPlugin = oleReader.GetString(oleReader.GetOrdinal("Plugin"));
                }

                // FullPFolder decides the shape of the patch 2 search. A non-empty value matches
                // candidates by folder; an empty value matches them by a smaller ID.
                if (oleReader.GetValue(oleReader.GetOrdinal("FullPFolder")) == System.DBNull.Value)
                {
                    strFilePath = "";
                }
                else
                {
                    strFilePath = oleReader.GetString(oleReader.GetOrdinal("FullPFolder"));
                }

                // From here on all of the row's data is held in locals, and every later query runs
                // through oleCmd.
                oleReader.Close();

                if (lngPatch == 1L)
                {
                    // Names longer than 255 characters are cut to their first 250 for this lookup.
                    // A 300-character name is searched as its first 250 characters; a name of
                    // exactly 255 is used whole.
                    if ((strFileName.Length > 255))
                    {
                        strQry = strFileName.Substring(0, 250);
                    }
                    else
                    {
                        strQry = strFileName;
                    }

                    //check if super base exists....
                    oleCmd.Parameters.Clear();
                    oleCmd.Parameters.AddWithValue("@FileName", strQry);
                    // OleDb binds ? placeholders by position, so the single @FileName value fills
                    // FileName = ?. The set ID is written into the text, and only rows with
                    // PatchStatus 0 are considered.
                    strQry = "SELECT * FROM [Patch] WHERE [FileName] = ? AND SetNameID = " + lngSetNameID + " AND PatchStatus = 0";

                    Restore.UIControls.Manager.WriteLog("Query(1) - " + strQry);

                    oleCmd.CommandText = strQry;

                    OleDbDataReader oleBaseReader = oleCmd.ExecuteReader();


                    // If rows come back but none carries this file's CatalogID, blnBaseExists ends
                    // false and superBasePath stays null.
                    if (oleBaseReader.HasRows)
                    {
                        // Rows are read until the one whose CatalogID matches this file; the loop
                        // stops there, so that row decides blnBaseExists.
                        while (oleBaseReader.Read())
                        {
                            // determine if base record is found....?!
                            if (lngFileID == oleBaseReader.GetInt32(oleBaseReader.GetOrdinal("CatalogID")))
                            {
                                //build path
                                // determine if super base exists

                                superBasePath = GarleVikUI.AppendBS(getPatchRefPath()) + oleBaseReader.GetString(oleBaseReader.GetOrdinal("BasePatchName"));

                                // superBasePath keeps the built path even when File.Exists is
                                // false, so cRestore gets both the path and a separate existence
                                // flag.
                                if (File.Exists(superBasePath))
                                    blnBaseExists = true;
                                else
                                    blnBaseExists = false;
                                break;
                            }
                            else
                            {
                                blnBaseExists = false;
                            }
                        }
                    }
                    else
                    {
                        blnBaseExists = false;
                    }

                    oleBaseReader.Close();
                }

                // Both values reach the cRestore constructor unchanged, because nothing below
                // assigns them again.
                blnIsSuperBase = false;
                superBasePluginVersion = "";

                // Searches Catalog for a Patch = 1 entry in the same set. DateStamp DESC puts the
                // newest candidate first, and only that first row is used below.
                if (lngPatch == 2L)
                {
                    oleCmd.Parameters.Clear();

                    if (strFilePath != "")
                    {
                        if (blnLongPath)
                        {
                            // With a long path only the SubFolder value is a parameter, because
                            // LongPathID is written into the text. The folder is bound to LIKE ?
                            // as it stands.
                            strQry = "SELECT * FROM Catalog WHERE LongPathID = " + lngLongPathID + " AND SetNameID = " + lngSetNameID + " AND SubFolder LIKE ? AND Patch = 1 ORDER BY DateStamp DESC";
                            oleCmd.Parameters.AddWithValue("@SubFolder", strFilePath);

                        }
                        else
                        {
                            // Positional binding means Filename must be added before SubFolder,
                            // matching the order of the two placeholders in the text.
                            strQry = "SELECT * FROM Catalog WHERE Filename = ? AND SetNameID = " + lngSetNameID + " AND SubFolder LIKE ? AND Patch = 1 ORDER BY DateStamp DESC";
                            oleCmd.Parameters.AddWithValue("@Filename", strFileName);
                            oleCmd.Parameters.AddWithValue("@SubFolder", strFilePath);

                        }
                    }
                    else if (blnLongPath)
                        strQry = "SELECT * FROM Catalog WHERE LongPathID = " + lngLongPathID + " AND SetNameID = " + lngSetNameID + " AND ID < " + lngFileID + " AND Patch = 1 ORDER BY DateStamp DESC";
                    else
                    {
                        // Without a folder, a candidate must have a smaller ID than this entry,
                        // which limits the search to rows whose ID precedes it.
                        strQry = "SELECT * FROM Catalog WHERE Filename = ? AND SetNameID = " + lngSetNameID + " AND ID < " + lngFileID + " AND Patch = 1 ORDER BY DateStamp DESC";
                        oleCmd.Parameters.AddWithValue("@Filename", strFileName);
                    }

                    Restore.UIControls.Manager.WriteLog("Query(2) - " + strQry);

                    oleCmd.CommandText = strQry;
                    OleDbDataReader oleBaseReader = oleCmd.ExecuteReader();

                    // When the folder-based search finds nothing, it is retried with SubFolder
                    // equal to FirstSlash(strFilePath), an exact match instead of LIKE; the
                    // retry's reader replaces the empty one.
                    if (!oleBaseReader.HasRows)
                    {
                        oleCmd.Parameters.Clear();

                        if (strFilePath != "")
                        {
                            strFirstFolder = FirstSlash(strFilePath);

                            if (blnLongPath)
                            {

                                strQry = "SELECT * FROM Catalog WHERE LongPathID = " + lngLongPathID + " AND SetNameID = " + lngSetNameID + " AND SubFolder = ? AND Patch = 1 ORDER BY DateStamp DESC";
                                oleCmd.Parameters.AddWithValue("@SubFolder", strFirstFolder);

                            }
                            else
                            {
                                strQry = "SELECT * FROM Catalog WHERE Filename = ? AND SetNameID = " + lngSetNameID + " AND SubFolder = ? AND Patch = 1 ORDER BY DateStamp DESC";
                                oleCmd.Parameters.AddWithValue("@Filename", strFileName);
                                oleCmd.Parameters.AddWithValue("@SubFolder", strFirstFolder);

                            }
                        }
                        else if (blnLongPath)
                        {
                            strQry = "SELECT * FROM Catalog WHERE LongPathID = " + lngLongPathID + " AND SetNameID = " + lngSetNameID + " AND ID < " + lngFileID + " AND Patch = 1 ORDER BY DateStamp DESC";


                        }
                        else
                        {
                            strQry = "SELECT * FROM Catalog WHERE Filename = ? AND SetNameID = " + lngSetNameID + " AND ID < " + lngFileID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            oleCmd.Parameters.AddWithValue("@Filename", strFileName);


                        }

                        // The empty first reader is closed before the retry runs and takes its
                        // place.
                        oleBaseReader.Close();

                        Restore.UIControls.Manager.WriteLog("Query(3) - " + strQry);

                        oleCmd.CommandText = strQry;
                        oleBaseReader = oleCmd.ExecuteReader();
                    }

                    // oleBaseReader stays open below, so later lookups run on a separate command.
                    oleCmd = new OleDbCommand(null, oleCmd.Connection);

                    if (oleBaseReader.HasRows)
                    {

                        // Only the first, newest row is read. Its ID becomes lngPatchID, the base
                        // ID passed to AddBaseInfo and matched against Patch.CatalogID.
                        if (oleBaseReader.Read())
                        {

                            lngPatchID = oleBaseReader.GetInt32(oleBaseReader.GetOrdinal("ID"));

                            // A NULL Filename means the base entry's name is taken from LongPaths
                            // through its LongpathID. If that lookup finds no row, strBaseFileName
                            // stays null and the Length check further on throws into the outer
                            // catch.
                            if (oleBaseReader.GetValue(oleBaseReader.GetOrdinal("Filename")) == System.DBNull.Value)
                            {
                                lngPathID = oleBaseReader.GetInt32(oleBaseReader.GetOrdinal("LongpathID"));

                                oleCmd.Parameters.Clear();
                                oleCmd.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + lngPathID;

                                Restore.UIControls.Manager.WriteLog("Query(4) - " + oleCmd.CommandText);

                                OleDbDataReader longPathReader = oleCmd.ExecuteReader();

                                if (longPathReader.Read())
                                {
                                    // This long path serves both as the name searched in the Patch
                                    // table and as the base file name handed to AddBaseInfo.
                                    strBaseFileName = longPathReader.GetString(longPathReader.GetOrdinal("LongPath"));
                                }

                                longPathReader.Close();
                            }
                            else
                            {
                                strBaseFileName = oleBaseReader.GetString(oleBaseReader.GetOrdinal("Filename"));
                            }


                            // The base entry's columns use the same NULL defaults and the same
                            // DecryptString step as this entry's own columns.
                            strBaseExt = oleBaseReader.GetString(oleBaseReader.GetOrdinal("Extension"));
                            lngBaseSetID = oleBaseReader.GetInt32(oleBaseReader.GetOrdinal("SetNameID"));
                            dtBaseFileFileDate = oleBaseReader.GetDateTime(oleBaseReader.GetOrdinal("DateStamp"));
                            strBaseFileAttrs = GarleVikUI.DecryptString(oleBaseReader.GetString(oleBaseReader.GetOrdinal("Attributes")));
                            if (oleBaseReader.GetValue(oleBaseReader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                            {
                                intBaseFileStorMethod = 0;
                            }
                            else
                            {
                                intBaseFileStorMethod = oleBaseReader.GetInt32(oleBaseReader.GetOrdinal("StoreMethod"));
                            }
                            if (intBaseFileStorMethod == 0L)
                            {
                                strBaseStoreFile = oleBaseReader.GetString(oleBaseReader.GetOrdinal("Filename")) + "." + strExt;
                            }
                            else
                            {
                                strBaseStoreFile = oleBaseReader.GetString(oleBaseReader.GetOrdinal("StoreName"));
                            }
                            if (oleBaseReader.GetValue(oleBaseReader.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                            {
                                intBaseEncrMethod = 0;
                            }
                            else
                            {
                                intBaseEncrMethod = oleBaseReader.GetInt32(oleBaseReader.GetOrdinal("EncryptMethod"));
                            }
                            if (oleBaseReader.GetValue(oleBaseReader.GetOrdinal("SubFolder")) == System.DBNull.Value)
                            {
                                strBaseFileSubFolder = "";
                            }
                            else
                            {
                                strBaseFileSubFolder = oleBaseReader.GetString(oleBaseReader.GetOrdinal("SubFolder"));
                            }
                            if (oleBaseReader["OrigSize"] == null | oleBaseReader["OrigSize"] == DBNull.Value)
                            {
                                dblBaseFileOrigSize = 0;
                            }
                            else
                            {
                                dblBaseFileOrigSize = Convert.ToDouble(oleBaseReader["OrigSize"]);
                            }
                            if (oleBaseReader["PrepSize"] == null | oleBaseReader["PrepSize"] == DBNull.Value)
                            {
                                dblBaseFilePrepSize = 0;
                            }
                            else
                            {
                                dblBaseFilePrepSize = Convert.ToDouble(oleBaseReader["PrepSize"]);
                            }

                            //check if super base exists....
                            if ((strBaseFileName.Length > 255))
                            {
                                strQry = strBaseFileName.Substring(0, 250);
                            }
                            else
                            {
                                strQry = strBaseFileName;
                            }

                            // The base name, trimmed by the same 255/250 rule, is bound as the
                            // only parameter of this Patch lookup.
                            oleCmd.Parameters.Clear();
                            oleCmd.Parameters.AddWithValue("@FileName", strQry);
                            strQry = "SELECT * FROM Patch WHERE FileName = ? AND SetNameID = " + lngSetNameID + " AND PatchStatus = 0";

                            oleCmd.CommandText = strQry;

                            Restore.UIControls.Manager.WriteLog("Query(5) - " + oleCmd.CommandText);

                            OleDbDataReader olePatchReader = oleCmd.ExecuteReader();

                            if (olePatchReader.HasRows)
                            {
                                // Same matching-row rule as for patch 1 entries. Here
                                // CatalogID must equal the base entry's ID held in lngPatchID.
                                while (olePatchReader.Read())
                                {
                                    // determine if base record is found....?!
                                    if (lngPatchID == olePatchReader.GetInt32(olePatchReader.GetOrdinal("CatalogID")))
                                    {
                                        //build path
                                        // determine if super base exists
                                        superBasePath = GarleVikUI.AppendBS(getPatchRefPath()) + olePatchReader.GetString(olePatchReader.GetOrdinal("BasePatchName"));

                                        if (File.Exists(superBasePath))
                                            blnBaseExists = true;
                                        else
                                            blnBaseExists = false;
                                        break;
                                    }
                                    else
                                    {
                                        blnBaseExists = false;
                                    }
                                }
                            }
                            else
                            {
                                blnBaseExists = false;
                            }

                            olePatchReader.Close();
                        }


                    }
                    else
                    {
                        // When no base entry is found, the Patch table is searched by this entry's
                        // own name. Unlike the other Patch lookups, the first row returned is used
                        // without any CatalogID check.
                        if ((strFileName.Length > 255))
                        {
                            strQry = strFileName.Substring(0, 250);
                        }
                        else
                        {
                            strQry = strFileName;
                        }

                        //check if super base exists....
                        oleCmd.Parameters.Clear();
                        oleCmd.Parameters.AddWithValue("@FileName", strQry);
                        strQry = "SELECT * FROM Patch WHERE FileName = ? AND SetNameID = " + lngSetNameID + " AND PatchStatus = 0";

                        oleCmd.CommandText = strQry;

                        Restore.UIControls.Manager.WriteLog("Query(6) - " + oleCmd.CommandText);

                        OleDbDataReader olePatchReader = oleCmd.ExecuteReader();

                        if (olePatchReader.HasRows)
                        {
                            if (olePatchReader.Read())
                            {
                                //build path
                                // determine if super base exists
                                superBasePath = GarleVikUI.AppendBS(getPatchRefPath()) + olePatchReader.GetString(olePatchReader.GetOrdinal("BasePatchName"));

                                // As in the other lookups, the flag only reflects whether the
                                // built path exists on disk at the moment of the check.
                                if (File.Exists(superBasePath))
                                    blnBaseExists = true;
                                else
                                    blnBaseExists = false;

                            }
                            else
                            {
                                blnBaseExists = false;
                            }
                        }
                        else
                        {
                            blnBaseExists = false;
                        }

                        olePatchReader.Close();

                    }

                    // The base reader, whether from the first search or the retry, is closed here
                    // after the nested lookups have run on the separate command.
                    oleBaseReader.Close();

                }
                // Check Plugins for special file types


                if (strPlugin == "Active Directory")
                {
                    // The local machine name is passed to GarleVikUI.hasActDir. When that returns
                    // true the user sees the message and null is returned, so no cRestore is built
                    // for this entry.
                    string strHost = System.Environment.MachineName;

                    if (GarleVikUI.hasActDir(strHost))
                    {
                        MessageBox.Show("Active Directory is Online, please restart the System in Safe Mode: Directory Services Repair Mode to restore Active Directory");
                        return null;
                    }

                }
                else if (strPlugin == "SQL Server")
                {
                    // Reads the SetNames row of this entry's set. In the patch 1 path oleCmd still
                    // holds the @FileName parameter, and this query has no placeholder for it,
                    // hence the Clear.
                    strQry = "SELECT * FROM SetNames WHERE ID = " + lngSetNameID;

                    oleCmd.Parameters.Clear();
                    oleCmd.CommandText = strQry;

                    Restore.UIControls.Manager.WriteLog("Query(7) - " + oleCmd.CommandText);

                    OleDbDataReader sqlReader = oleCmd.ExecuteReader();
                    if (sqlReader.HasRows)
                    {
                        if (sqlReader.Read())
                        {
                            if (sqlReader.GetValue(sqlReader.GetOrdinal("SQLInstance")) != System.DBNull.Value)
                            {
                                sqlReader.GetString(sqlReader.GetOrdinal("SQLInstance"));
                            }

                            if (sqlReader.GetValue(sqlReader.GetOrdinal("SQLUser")) != System.DBNull.Value)
                            {
                                GarleVikUI.DecryptString(sqlReader.GetString(sqlReader.GetOrdinal("SQLUser")));
                            }

                            if (sqlReader.GetValue(sqlReader.GetOrdinal("SQLPass")) != System.DBNull.Value)
                            {
                                GarleVikUI.DecryptString(sqlReader.GetString(sqlReader.GetOrdinal("SQLPass")));
                            }

                        }
                    }

                    sqlReader.Close();

                }


                // superBasePath is the last path built by any Patch lookup, or null when none ran
                // or none matched. The final argument is always 0 here.
                Restore.UIControls.cRestore restoreFile = new Restore.UIControls.cRestore(lngFileID, strFileName, strExt,
                    strSubFolder, lngSetNameID, dateFileStamp, strFileAttrs, strFileName, intStorMethod, strStorFile,
                    intEncrMethod, strPlugin, strFile, lngOrigSize, lngPrepSize, lngPatch, superBasePluginVersion, blnIsSuperBase, superBasePath, 0);

                // Only patch 2 entries get base details. If no base row was found, AddBaseInfo
                // still runs with lngPatchID 0 and null names from the initial values. Patch 1
                // entries get just the existence flag, and other entries get neither.
                if (lngPatch == 2L)
                {
                    restoreFile.AddBaseInfo(lngPatchID, strBaseFileName, strBaseExt, strBaseFileSubFolder, lngBaseSetID, dtBaseFileFileDate, strBaseFileAttrs, strBaseFileName, intBaseFileStorMethod, strBaseStoreFile, intBaseEncrMethod, dblBaseFileOrigSize, dblBaseFilePrepSize, blnBaseExists);
                }
                else if (lngPatch == 1L)
                {
                    restoreFile.bBaseExists = blnBaseExists;
                }


                return restoreFile;
            }
            catch (System.Exception exc)
            {
                // Any exception, including a NULL in a column read with GetString or GetInt32,
                // shows a message box and returns a default cRestore instead of null. Callers
                // therefore have to tell this result apart from the Active Directory null.
                MessageBox.Show("ERROR in retriving file information from the catalog, Error Information: " + exc.Message);
                return new Restore.UIControls.cRestore();
            }
        }
    }
}
