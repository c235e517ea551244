/*
 * Builds a fuller restore entry from a catalog entry by querying the SQL catalog over the form's
 * shared sqlConn. The entry's fields are copied into locals, then the branch is chosen by
 * PatchType and the dependent folder. PatchType 1 checks the Patch table for the entry itself.
 * PatchType 2 finds the newest matching FullCatalog base row, resolves a long path through
 * LongPaths when needed, and checks that base's patch file. A dependent folder (used whenever
 * PatchType is not 2) finds a base row the same way. The SQL Server plug-in also loads decrypted
 * credentials from SetNames, and a new cRestore gets the copied fields, base details and flags.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.Data.SqlClient;
using Restore.UIControls;

namespace CalbeZo



{
    public partial class calbeZo : Form
    {

        /// <summary>
        /// Builds and returns a new cRestore; the argument is only read. HasFullInformation is set
        /// to 1 when every step succeeds and to 2 on any exception. The connection is opened on
        /// demand and left open on return.
        /// </summary>
        private cRestore PopulateRestore_forSQLDB_Bkup(cRestore cRestCopy)
        {
            // The log lines here and in the catch block use the label PopulateRestore_SQLDB, so
            // search logs for that text rather than this method's name.
            Manager.WriteLog("CALLING PopulateRestore_SQLDB(cRestore)...");
            // These locals mirror the incoming entry's fields and are passed unchanged to the
            // cRestore constructor at the end.
            string sFileName     = null;            // X
            string sExtension    = null;            // X
            long   lSNID         = 0;               // X
            DateTime dtDateStamp;                   // X
            string sAttribs      = null;            // X
            int    iStoreMethod  = 0;               // X
            string sStoreName    = null;            // X
            int    iEncryptMethod = 0;              // X
            string sSubFolder    = null;            // X
            double dOrigSize     = 0;               // X
            double dPrepSize     = 0;               // X
            long lPatchType      = 0;               // X
            string sPlugIn       = null;            // X

                        
            string sFile         = null;            // X
            long lRcdID          = 0;               // X

            // The sBase* and lBase* locals describe the base record found in FullCatalog. If no
            // base row is read, they keep these defaults (null, 0, default DateTime) and are still
            // passed to AddBaseInfo.
            string sBaseFile     = null;            // X
            string sBaseExtension = null;
            double dBaseOrigSize = 0;               // X
            double dBasePrepSize = 0;               // X
            long lBaseSetID      = 0;               // X
            long lBaseRcdID      = 0;               // X
            long lBaseLPathID    = 0;

            DateTime dtBaseDateStamp = new DateTime();  // X
            string sBaseAttribs      = null;            // X
            int    iBaseStoreMethod  = 0;               // X
            string sBaseStoreName    = null;            // X
            int    iBaseEncryptMethod = 0;              // X
            string sBaseSubFolder    = null;              // X
            
            // Credentials stay empty strings unless the plug-in is "SQL Server" and its SetNames
            // row has non-null values.
            string sSQLInstance = "";                     // X
            string sSQLUser = "";
            string sSQLPass = "";

            string sFolderPath = null;

            string sPatchFileName = null;                       // X
            // bPatchExistsInCopy is copied from the entry. bPatchExistsInBase is computed by
            // whichever Patch lookup runs, and stays false if none runs or none matches.
            bool bPatchExistsInCopy = false;                    // X
            bool bPatchExistsInBase = false;                    // X

            // bDependentCopy becomes true only in the dependent-folder branch. Later it triggers
            // AddBaseInfo and sets HasDependentFile.
            string sDependentFolder = "";                       // XX
            bool bDependentCopy = false;                        // XX

            long lLPathID = 0;                                  // X
            bool bLongName = false;                             // X

            long lPatch = 0;                                    // X

            string sShortPath = null;                           // X
            // sBasePatchFile stays empty unless a Patch row supplies a BasePatchName, and it goes
            // into the constructor either way.
            string sBasePatchFile = "";                         // X
            string sDependentPatchFile = null;

            string sSetName = null;
            string sFolder = null;

            cRestore cRestoreCopy;

            // All database and file checks sit in this try block, so any failure (closed server,
            // missing column, null cast) yields a blank entry flagged with 2 instead of an
            // exception.
            try
            {
                sSQLInstance = "";
                sSQLUser = "";
                sSQLPass = "";

                // One command object is reused for every query; only CommandText changes. Each
                // reader is closed before the next ExecuteReader, because a SqlConnection without
                // multiple active result sets allows only one open reader at a time.
                SqlCommand sqlComm = new SqlCommand();
                sqlComm.Connection = sqlConn;

                // bPathID decides whether lookups match on LongPathID (true) or on Filename
                // (false).
                lRcdID = cRestCopy.RcdID;
                bLongName = cRestCopy.bPathID;
                lLPathID = cRestCopy.LPathID;
                sFileName = cRestCopy.FileName;
                sFile = cRestCopy.File;
                sExtension = cRestCopy.Ext;
                lSNID = cRestCopy.SNID;
                dtDateStamp = cRestCopy.DateStamp;
                sAttribs = cRestCopy.Attrib;
                iStoreMethod = cRestCopy.StoreMethod;
                sStoreName = cRestCopy.StoreName;
                iEncryptMethod = cRestCopy.EncryptMethod;
                sSubFolder = cRestCopy.SubFolder;
                dOrigSize = cRestCopy.OrigSize;
                dPrepSize = cRestCopy.PrepSize;
                lPatchType = cRestCopy.PatchType;
                sPlugIn = cRestCopy.PlugIn;
                sDependentFolder = cRestCopy.DependentFolder;
                sFolderPath = cRestCopy.FullPFolder;
                bPatchExistsInCopy = cRestCopy.bPatchExists;

                if (lPatchType == 1)   // Custom patch
                {
                    // Patch rows are looked up by a name cut to its first 250 characters when it
                    // is longer than 255. For example, a 300-character name is searched as its
                    // first 250 characters, while a 255-character name is kept whole. The same
                    // rule is applied before every Patch query below.
                    if (sFileName.Length > 255)
                        sPatchFileName = sFileName.Substring(0, 250);
                    else
                        sPatchFileName = sFileName;

                    // Apostrophes are doubled so the name stays inside the SQL literal: it's.doc
                    // becomes 'it''s.doc'. Only rows with PatchStatus = 0 are considered.
                    sqlComm.CommandText = "SELECT * FROM Patch WHERE FileName = '" +
                       sPatchFileName.Replace("'", "''") + "' AND SetNameID = " + lSNID +
                       " AND PatchStatus = 0";

                    Manager.WriteLog("QUERY 1 - " + sqlComm.CommandText);
                    // The open-if-closed check is repeated before every query, so any query can be
                    // the first one to run.
                    if (sqlComm.Connection.State != ConnectionState.Open)
                        sqlComm.Connection.Open();
                    SqlDataReader sqlReader = sqlComm.ExecuteReader();

                    if (sqlReader.HasRows)
                    {
                        // Several Patch rows can share a name within a set. Only the row whose
                        // CatalogID equals this entry's RcdID counts. The first such row sets the
                        // flag from a file-existence check and stops the loop; if no row matches,
                        // the flag ends false.
                        while (sqlReader.Read())
                        {
                            if (lRcdID == Convert.ToInt32(sqlReader["CatalogID"]))
                            {
                                // The base patch path is the patch reference folder, joined with a
                                // trailing backslash by AppendBS, followed by the BasePatchName
                                // column.
                                sBasePatchFile = GarleVikUI.AppendBS(getPatchRefPath()) + sqlReader.GetString(sqlReader.GetOrdinal("BasePatchName"));

                                if (System.IO.File.Exists(sBasePatchFile))
                                {
                                    bPatchExistsInBase = true;
                                }
                                else
                                {
                                    bPatchExistsInBase = false;
                                }
                                break;
                            }
                            else
                            {
                                bPatchExistsInBase = false;
                            }
                        }
                    }
                    else
                    {
                        bPatchExistsInBase = false;
                    }
                    sqlReader.Close();
                }
                // The else-if below is attached to this PatchType 2 test, so the dependent-folder
                // branch can run for PatchType 1 and any other value except 2.
                if (lPatchType == 2)  // Full / incremental
                {
                    // With a folder path, the base is searched by SubFolder LIKE the full path.
                    // Without one, it is restricted to catalog rows whose ID is below this entry's
                    // RcdID. Both forms keep only Patch = 1 rows and sort newest DateStamp first,
                    // because only the first row is read.
                    if (sFolderPath != "")   // With sub-folders
                    {
                        // Long-name entries are matched on LongPathID, since their Filename column
                        // holds no name.
                        if (bLongName)
                            sqlComm.CommandText = "SELECT * FROM FullCatalog WHERE LongPathID = " + lLPathID +
                                                 " AND SetNameID = " + lSNID +
                                                 " AND SubFolder LIKE '" +
                                                 sFolderPath.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                        else
                            sqlComm.CommandText = "SELECT * FROM FullCatalog WHERE Filename = '" +
                                                sFileName.Replace("'", "''") +
                                                "' AND SetNameID = " + lSNID +
                                                " AND SubFolder LIKE '" +
                                                sFolderPath.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                    }
                    else     // No sub-folders
                    {
                        if (bLongName)
                            sqlComm.CommandText = "SELECT * FROM FullCatalog WHERE LongPathID = " + lLPathID +
                                                " AND SetNameID = " + lSNID +
                                                " AND ID < " + lRcdID +
                                                " AND Patch = 1 ORDER BY DateStamp DESC";
                        else
                            sqlComm.CommandText = "SELECT * FROM FullCatalog WHERE Filename = '" +
                                                  sFileName.Replace("'", "''") +
                                                  "' AND SetNameID = " + lSNID +
                                                  " AND ID < " + lRcdID +
                                                  " AND Patch = 1 ORDER BY DateStamp DESC";
                    }

                    Manager.WriteLog("QUERY 2 - " + sqlComm.CommandText);
                    if (sqlComm.Connection.State != ConnectionState.Open)
                        sqlComm.Connection.Open();
                    SqlDataReader sqlReader1 = sqlComm.ExecuteReader();

                    // When the first query finds nothing, a second query runs. With a folder path,
                    // it compares SubFolder by equality against FirstSlash's result for that path;
                    // without one, it reissues the ID-bounded query.
                    if (!sqlReader1.HasRows)
                    {
                        if (sFolderPath != "")  // With sub-folders
                        {
                            sShortPath = FirstSlash(sFolderPath);  // Determine first folder

                            if (bLongName)
                                sqlComm.CommandText = "SELECT * FROM FullCatalog WHERE LongPathID = " + lLPathID +
                                                    " AND SetNameID = " + lSNID +
                                                    " AND SubFolder = '" +
                                                    sShortPath.Replace("'", "''") +
                                                    "' AND Patch = 1 ORDER BY DateStamp DESC";
                            else
                                sqlComm.CommandText = "SELECT * FROM FullCatalog WHERE Filename = '" +
                                                    sFileName.Replace("'", "''") +
                                                    "' AND SetNameID = " + lSNID +
                                                    " AND SubFolder = '" +
                                                    sShortPath.Replace("'", "''") +
                                                    "' AND Patch = 1 ORDER BY DateStamp DESC";

                        }
                        else  // No sub-folders
                        {
                            if (bLongName)
                                sqlComm.CommandText = "SELECT * FROM FullCatalog WHERE LongPathID = " + lLPathID +
                                                    " AND SetNameID = " + lSNID +
                                                    " AND ID < " + lRcdID +
                                                    " AND Patch = 1 ORDER BY DateStamp DESC";
                            else
                                sqlComm.CommandText = "SELECT * FROM FullCatalog WHERE Filename = '" +
                                                    sFileName.Replace("'", "''") +
                                                    "' AND SetNameID = " + lSNID +
                                                    " AND ID < " + lRcdID +
                                                    " AND Patch = 1 ORDER BY DateStamp DESC";
                        }

                        // The empty reader must be closed before the fallback query executes on
                        // the same connection; the same variable then holds the new reader.
                        sqlReader1.Close();
                        Manager.WriteLog("QUERY 3 - " + sqlComm.CommandText);
                        if (sqlComm.Connection.State != ConnectionState.Open)
                            sqlComm.Connection.Open();
                        sqlReader1 = sqlComm.ExecuteReader();
                    }

                    // Only the first, newest row is used as the base record.
                    if (sqlReader1.HasRows)
                    {
                        if (sqlReader1.Read())
                        {
                            lBaseLPathID = 0;

                            lBaseRcdID = Convert.ToInt32(sqlReader1["ID"]);
                            

                            // A null Filename marks a long-path row; its path ID is taken from the
                            // LPathID column and turned into a name later through LongPaths.
                            // Otherwise Filename becomes the base file.
                            if (sqlReader1.GetValue(sqlReader1.GetOrdinal("Filename")) == DBNull.Value)   // Long path
                                lBaseLPathID = sqlReader1.GetInt32(sqlReader1.GetOrdinal("LPathID"));
                            else
                                sBaseFile = sqlReader1.GetString(sqlReader1.GetOrdinal("Filename"));
                            sBaseExtension = sqlReader1.GetString(sqlReader1.GetOrdinal("Extension"));
                            lBaseSetID = sqlReader1.GetInt32(sqlReader1.GetOrdinal("SetNameID"));
                            dtBaseDateStamp = sqlReader1.GetDateTime(sqlReader1.GetOrdinal("DateStamp"));
                            // Attributes are stored encrypted and are decrypted with DecryptString
                            // before being kept.
                            sBaseAttribs = GarleVikUI.DecryptString(sqlReader1.GetString(sqlReader1.GetOrdinal("Attributes")));

                            // A null StoreMethod counts as 0. With 0 the store name is built from
                            // the base Filename plus this entry's own extension, so Filename
                            // "report" and extension "docx" give "report.docx". Any other method
                            // uses the StoreName column.
                            if (sqlReader1.GetValue(sqlReader1.GetOrdinal("StoreMethod")) == DBNull.Value)
                                iBaseStoreMethod = 0;
                            else
                                iBaseStoreMethod = sqlReader1.GetInt32(sqlReader1.GetOrdinal("StoreMethod"));

                            if (iBaseStoreMethod == 0)
                                sBaseStoreName = sqlReader1.GetString(sqlReader1.GetOrdinal("Filename")) +
                                                 "." + sExtension;
                            else
                                sBaseStoreName = sqlReader1.GetString(sqlReader1.GetOrdinal("StoreName"));

                            // Null EncryptMethod and SubFolder fall back to 0 and the empty
                            // string, so AddBaseInfo never receives DBNull.
                            if (sqlReader1.GetValue(sqlReader1.GetOrdinal("EncryptMethod")) == DBNull.Value)
                                iBaseEncryptMethod = 0;
                            else
                                iBaseEncryptMethod = sqlReader1.GetInt32(sqlReader1.GetOrdinal("EncryptMethod"));

                            if (sqlReader1.GetValue(sqlReader1.GetOrdinal("SubFolder")) == DBNull.Value)
                                sBaseSubFolder = "";
                            else
                                sBaseSubFolder = sqlReader1.GetString(sqlReader1.GetOrdinal("SubFolder"));

                            // Missing or null sizes become 0; otherwise the column value is
                            // converted to double.
                            if ((sqlReader1["OrigSize"] == null) || (sqlReader1["OrigSize"] == DBNull.Value))
                                dBaseOrigSize = 0;
                            else
                                dBaseOrigSize = Convert.ToDouble(sqlReader1["OrigSize"]);

                            if ((sqlReader1["PrepSize"] == null) || (sqlReader1["PrepSize"] == DBNull.Value))
                                dBasePrepSize = 0;
                            else
                                dBasePrepSize = Convert.ToDouble(sqlReader1["PrepSize"]);

                            // The patch lookup name is cut from the catalog Filename here; if
                            // Filename was null, sBaseFile is still null and the name is cut from
                            // the long path after the LongPaths query below.
                            if (sBaseFile != null && sBaseFile.Length > 255)
                                sPatchFileName = sBaseFile.Substring(0, 250);
                            else
                                sPatchFileName = sBaseFile;

                            // The reader is closed here so the LongPaths and Patch queries can run
                            // on the connection.
                            sqlReader1.Close();

                            // lBaseLPathID is above 0 only when Filename was null. The LongPaths
                            // row then supplies the full path, which replaces sBaseFile and
                            // becomes the patch lookup name under the 255/250 rule.
                            if (lBaseLPathID > 0)
                            {
                                sqlComm.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + lBaseLPathID;

                                Manager.WriteLog("QUERY 4 - " + sqlComm.CommandText);
                                if (sqlComm.Connection.State != ConnectionState.Open)
                                    sqlComm.Connection.Open();
                                SqlDataReader sqlReader3 = sqlComm.ExecuteReader();

                                if (sqlReader3.Read())
                                    sBaseFile = sqlReader3.GetString(sqlReader3.GetOrdinal("LongPath"));

                                sqlReader3.Close();
                                sPatchFileName = sBaseFile.Length > 255 ? sBaseFile.Substring(0, 250) : sBaseFile;
                            }

                            // The base's patch is looked up by the base name, but within this
                            // entry's set (lSNID) and not the base row's SetNameID.
                            sqlComm.CommandText = "SELECT * FROM Patch WHERE FileName = '" +
                                                  sPatchFileName.Replace("'", "''") +
                                                  "' AND SetNameID = " + lSNID +
                                                  " AND PatchStatus = 0";

                            Manager.WriteLog("QUERY 5 - " + sqlComm.CommandText);
                            if (sqlComm.Connection.State != ConnectionState.Open)
                                sqlComm.Connection.Open();
                            SqlDataReader sqlReader4 = sqlComm.ExecuteReader();

                            if (sqlReader4.HasRows)
                            {
                                // A row counts only if its CatalogID equals the base record's ID.
                                // The first match decides bPatchExistsInBase and stops the loop.
                                while (sqlReader4.Read())
                                {
                                    if (lBaseRcdID == Convert.ToInt32(sqlReader4["CatalogID"]))
                                    {
                                        sBasePatchFile = GarleVikUI.AppendBS(getPatchRefPath()) + sqlReader4.GetString(sqlReader4.GetOrdinal("BasePatchName"));

                                        if (System.IO.File.Exists(sBasePatchFile))
                                        {
                                            bPatchExistsInBase = true;
                                        }
                                        else
                                        {
                                            bPatchExistsInBase = false;
                                        }
                                        break;
                                    }
                                    else
                                    {
                                        bPatchExistsInBase = false;
                                    }
                                }
                            }
                            else
                            {
                                bPatchExistsInBase = false;
                            }
                            sqlReader4.Close();
                        }
                        else
                            sqlReader1.Close();
                    }
                    else
                    {
                        // This path runs when neither the first nor the fallback query found a
                        // base row, so the Patch table is searched by the entry's own file name
                        // instead.
                        sqlReader1.Close();
                        if (sFileName.Length > 255)
                            sPatchFileName = sFileName.Substring(0, 250);
                        else
                            sPatchFileName = sFileName;

                        sqlComm.CommandText = "SELECT * FROM Patch WHERE FileName = '" +
                        sPatchFileName.Replace("'", "''") + "' AND SetNameID = " + lSNID +
                        " AND PatchStatus = 0";

                        Manager.WriteLog("QUERY 6 - " + sqlComm.CommandText);
                        if (sqlComm.Connection.State != ConnectionState.Open)
                            sqlComm.Connection.Open();
                        SqlDataReader sqlReader2 = sqlComm.ExecuteReader();

                        if (sqlReader2.HasRows)
                        {
                            // Unlike the other Patch lookups, the first returned row is used
                            // without comparing CatalogID.
                            if (sqlReader2.Read())
                            {
                                sBasePatchFile = GarleVikUI.AppendBS(getPatchRefPath()) + sqlReader2.GetString(sqlReader2.GetOrdinal("BasePatchName"));

                                if (System.IO.File.Exists(sBasePatchFile))
                                {
                                    bPatchExistsInBase = true;
                                }
                                else
                                {
                                    bPatchExistsInBase = false;
                                }
                            }
                            else
                            {
                                bPatchExistsInBase = false;
                            }
                        }
                        else
                        {
                            bPatchExistsInBase = false;
                        }
                        sqlReader2.Close();
                    }
                }
                else if ((sDependentFolder != "") && (sDependentFolder != null) && (sDependentFolder != "Full"))
                {
                    // Reached only when PatchType is not 2 and the dependent folder is neither
                    // null, empty nor "Full".
                    bDependentCopy = true;
                    // Unlike the PatchType 2 queries there is no Patch = 1 filter, so any matching
                    // catalog row qualifies, newest first.
                    if (bLongName)
                        sqlComm.CommandText = "SELECT * FROM FullCatalog WHERE LongPathID = " + lLPathID +
                                            " AND SetNameID = " + lSNID +
                                            " AND SubFolder LIKE '" +
                                            sDependentFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                    else
                        sqlComm.CommandText = "SELECT * FROM FullCatalog WHERE Filename = '" +
                                            sFileName.Replace("'", "''") +
                                            "' AND SetNameID = " + lSNID +
                                            " AND SubFolder LIKE '" +
                                            sDependentFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";

                    Manager.WriteLog("QUERY 7 - " + sqlComm.CommandText);
                    if (sqlComm.Connection.State != ConnectionState.Open)
                        sqlComm.Connection.Open();
                    SqlDataReader sqlReader5 = sqlComm.ExecuteReader();

                    // The fallback takes its first folder from the entry's FullPFolder path
                    // (sFolderPath), not from the dependent folder, and matches SubFolder by
                    // equality.
                    if (!sqlReader5.HasRows)  // If not tats rcd, get hi-level path
                    {
                        // Determine first sub-folder for a full in time
                        sShortPath = FirstSlash(sFolderPath);  // Determine first folder

                        if (bLongName)
                            sqlComm.CommandText = "SELECT * FROM FullCatalog WHERE LongPathID = " + lLPathID +
                                                " AND SetNameID = " + lSNID +
                                                " AND SubFolder = '" +
                                                sShortPath.Replace("'", "''") +
                                                "' ORDER BY DateStamp DESC";
                        else
                            sqlComm.CommandText = "SELECT * FROM FullCatalog WHERE Filename = '" +
                                                sFileName.Replace("'", "''") +
                                                "' AND SetNameID = " + lSNID +
                                                " AND SubFolder = '" +
                                                sShortPath.Replace("'", "''") +
                                                "' ORDER BY DateStamp DESC";

                        sqlReader5.Close();
                        Manager.WriteLog("QUERY 8 - " + sqlComm.CommandText);
                        if (sqlComm.Connection.State != ConnectionState.Open)
                            sqlComm.Connection.Open();
                        sqlReader5 = sqlComm.ExecuteReader();
                    }

                    // Read returns false on an empty result. The base locals then keep their
                    // defaults and lPatch stays 0, so the Patch lookup below is skipped.
                    if (sqlReader5.Read())
                    {
                        lBaseLPathID = 0;

                        lBaseRcdID = Convert.ToInt32(sqlReader5["ID"]);

                        if (sqlReader5.GetValue(sqlReader5.GetOrdinal("Filename")) == DBNull.Value)   // Long path
                            lBaseLPathID = sqlReader5.GetInt32(sqlReader5.GetOrdinal("LPathID"));
                        else
                            sBaseFile = sqlReader5.GetString(sqlReader5.GetOrdinal("Filename"));
                        sBaseExtension = sqlReader5.GetString(sqlReader5.GetOrdinal("Extension"));
                        lBaseSetID = sqlReader5.GetInt32(sqlReader5.GetOrdinal("SetNameID"));
                        dtBaseDateStamp = sqlReader5.GetDateTime(sqlReader5.GetOrdinal("DateStamp"));
                        sBaseAttribs = GarleVikUI.DecryptString(sqlReader5.GetString(sqlReader5.GetOrdinal("Attributes")));

                        if (sqlReader5.GetValue(sqlReader5.GetOrdinal("StoreMethod")) == DBNull.Value)
                            iBaseStoreMethod = 0;
                        else
                            iBaseStoreMethod = sqlReader5.GetInt32(sqlReader5.GetOrdinal("StoreMethod"));

                        if (iBaseStoreMethod == 0)
                            sBaseStoreName = sqlReader5.GetString(sqlReader5.GetOrdinal("Filename")) +
                        "." + sExtension;
                        else
                            sBaseStoreName = sqlReader5.GetString(sqlReader5.GetOrdinal("StoreName"));

                        if (sqlReader5.GetValue(sqlReader5.GetOrdinal("EncryptMethod")) == DBNull.Value)
                            iBaseEncryptMethod = 0;
                        else
                            iBaseEncryptMethod = sqlReader5.GetInt32(sqlReader5.GetOrdinal("EncryptMethod"));

                        if (sqlReader5.GetValue(sqlReader5.GetOrdinal("SubFolder")) == DBNull.Value)
                            sBaseSubFolder = "";
                        else
                            sBaseSubFolder = sqlReader5.GetString(sqlReader5.GetOrdinal("SubFolder"));

                        if ((sqlReader5["OrigSize"] == null) || (sqlReader5["OrigSize"] == DBNull.Value))
                            dBaseOrigSize = 0;
                        else
                            dBaseOrigSize = Convert.ToDouble(sqlReader5["OrigSize"]);

                        if ((sqlReader5["PrepSize"] == null) || (sqlReader5["PrepSize"] == DBNull.Value))
                            dBasePrepSize = 0;
                        else
                            dBasePrepSize = Convert.ToDouble(sqlReader5["PrepSize"]);

                        // A null Patch column counts as 0; only a value of 1 leads to the Patch
                        // lookup.
                        if (sqlReader5.GetValue(sqlReader5.GetOrdinal("Patch")) == DBNull.Value)
                            lPatch = 0;
                        else
                            lPatch = sqlReader5.GetInt32(sqlReader5.GetOrdinal("Patch"));
                        if (sBaseFile.Length > 255)
                            sPatchFileName = sBaseFile.Substring(0, 250);
                        else
                            sPatchFileName = sBaseFile;
                    }
                    sqlReader5.Close();

                    // The Patch lookup here uses the entry's own FileName under the 255/250 rule,
                    // but matches CatalogID against the base record's ID.
                    if (lPatch == 1)
                    {
                        if (cRestCopy.FileName.Length > 255)
                            sPatchFileName = cRestCopy.FileName.Substring(0, 250);
                        else
                            sPatchFileName = cRestCopy.FileName;

                        sqlComm.CommandText = "SELECT * FROM Patch WHERE FileName = '" +
                                              sPatchFileName.Replace("'", "''") +
                                              "' AND SetNameID = " + lSNID +
                                              " AND PatchStatus = 0";

                        Manager.WriteLog("QUERY 9 - " + sqlComm.CommandText);
                        if (sqlComm.Connection.State != ConnectionState.Open)
                            sqlComm.Connection.Open();
                        SqlDataReader sqlReader9 = sqlComm.ExecuteReader();

                        if (sqlReader9.HasRows)
                        {
                            // The loop does not stop at a match, so when several rows carry that
                            // CatalogID, the last one read decides bPatchExistsInBase.
                            while (sqlReader9.Read())
                            {
                                if (lBaseRcdID == Convert.ToInt32(sqlReader9["CatalogID"]))
                                {
                                    sDependentPatchFile = GarleVikUI.AppendBS(getPatchRefPath()) + sqlReader9.GetString(sqlReader9.GetOrdinal("BasePatchName"));

                                    bPatchExistsInBase = System.IO.File.Exists(sDependentPatchFile);
                                }
                            }
                        }

                        sqlReader9.Close();
                    }
                }
                // Plug-in names are compared as exact, case-sensitive strings; any other value
                // skips both branches.
                if (sPlugIn == "Active Directory")
                {
                    sFolder = System.Environment.MachineName;

                    // hasActDir is called with the local machine name as its argument.
                    GarleVikUI.hasActDir(sFolder);
                }
                else if (sPlugIn == "SQL Server")
                {
                    // The set's SetNames row supplies the SQL instance and the credentials for
                    // this restore.
                    sqlComm.CommandText = "SELECT * FROM SetNames WHERE ID = " +
                                          lSNID;

                    Manager.WriteLog("QUERY 10 - " + sqlComm.CommandText);
                    if (sqlComm.Connection.State != ConnectionState.Open)
                        sqlComm.Connection.Open();
                    SqlDataReader sqlReader = sqlComm.ExecuteReader();

                    if (sqlReader.HasRows)
                    {
                        if (sqlReader.Read())
                        {
                            if (sqlReader.GetValue(sqlReader.GetOrdinal("SQLInstance")) == DBNull.Value)
                                sSQLInstance = "";
                            else
                                sSQLInstance = sqlReader.GetString(sqlReader.GetOrdinal("SQLInstance"));

                            // User and password are stored encrypted and are decrypted before
                            // being placed on the entry. The instance name is read as plain text.
                            if (sqlReader.GetValue(sqlReader.GetOrdinal("SQLUser")) == DBNull.Value)
                                sSQLUser = "";
                            else
                                sSQLUser = GarleVikUI.DecryptString(sqlReader.GetString(sqlReader.GetOrdinal("SQLUser")));

                            if (sqlReader.GetValue(sqlReader.GetOrdinal("SQLPass")) == DBNull.Value)
                                sSQLPass = "";
                            else
                                sSQLPass = GarleVikUI.DecryptString(sqlReader.GetString(sqlReader.GetOrdinal("SQLPass")));

                        }
                    }
                    sqlReader.Close();

                 }
                // sFileName fills both name slots of the constructor. sSetName is never assigned
                // in this method, so it is passed as null.
                cRestoreCopy = new cRestore(lRcdID, sFileName, sExtension,
                    sSubFolder, lSNID, dtDateStamp, sAttribs, sFileName,
                    iStoreMethod, sStoreName, iEncryptMethod, sPlugIn,
                    sFile, dOrigSize, dPrepSize, lPatchType, sSetName,
                    bPatchExistsInCopy, sBasePatchFile, lLPathID);
                cRestoreCopy.SQLInstance = sSQLInstance;
                cRestoreCopy.SQLUser = sSQLUser;
                cRestoreCopy.SQLPass = sSQLPass;

                // Base details are attached for PatchType 2 and for dependent entries even when no
                // base row was found; in that case the defaults go in. sBaseFile fills both name
                // slots, as sFileName does in the constructor.
                if ((lPatchType == 2) || (bDependentCopy))
                {
                    cRestoreCopy.AddBaseInfo(lBaseRcdID, sBaseFile, sBaseExtension,
                                            sBaseSubFolder, lBaseSetID, dtBaseDateStamp,
                                            sBaseAttribs, sBaseFile, iBaseStoreMethod,
                                            sBaseStoreName, iBaseEncryptMethod,
                                            dBaseOrigSize, dBasePrepSize, bPatchExistsInBase);
                }
                else if (lPatchType == 1)
                {
                    // PatchType 1 entries without a dependent folder carry only the result of the
                    // patch existence check.
                    cRestoreCopy.bBaseExists = bPatchExistsInBase;
                }
                if (bDependentCopy)
                {
                    cRestoreCopy.HasDependentFile = true;
                    cRestoreCopy.DependentFolder = sDependentFolder;
                }

                if (sPlugIn == "Active Directory")
                {
                    sFolder = System.Environment.MachineName;
                }
                // The value 1 marks a completed lookup; the catch block uses 2 for a failed one.
                cRestoreCopy.HasFullInformation = 1;
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in PopulateRestore_SQLDB() - " + ex.Message);
                
                // After a failure, none of the incoming entry's fields are carried over; the
                // returned object is default-constructed apart from the flag.
                cRestoreCopy = new cRestore();
                cRestoreCopy.HasFullInformation = 2;

            }

            // On success this is the newly built entry, on failure the blank one flagged 2; the
            // argument itself is never returned.
            return cRestoreCopy;
        }

    }
}
