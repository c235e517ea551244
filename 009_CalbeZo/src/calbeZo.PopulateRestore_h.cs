/*
 * Builds a filled-in restore record from the catalog for one file, given a record that already
 * carries its basic values. For patch type 1 it checks whether the base patch that the Patch table
 * names for this catalog record exists on disk under the patch reference path. For patch type 2
 * (patch on patch), and for files with a dependent folder, it finds the newest matching
 * FullCatalog entry, reads that entry's storage details, and looks up the entry's own base patch.
 * For the SQL Server plug-in it also reads the instance name and decrypted credentials from
 * SetNames. Every query runs through one OleDbCommand on the form's oleDB connection, which is
 * opened on demand, and each reader is closed before the command is reused. The result is a new
 * cRestore marked HasFullInformation 1, or an empty one marked 2 after a logged exception.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.IO;

namespace CalbeZo
{
    public partial class calbeZo : System.Windows.Forms.Form
    {
        #region PopulateRestore Methods

        /// <summary>
        /// Returns a new cRestore and only reads from cRestCopy. Callers tell success from failure
        /// by HasFullInformation: 1 means every lookup finished, and 2 means an exception was
        /// caught and the record is empty.
        /// </summary>
        private Restore.UIControls.cRestore PopulateRestore_h(Restore.UIControls.cRestore cRestCopy)
        {
            Restore.UIControls.Manager.WriteLog("CALLING PopulateRestore(cRestore)...");
            //Reads the Catalog and returns the Record loaded with the
            //catalog data of the specified record

            long nRcdID = 0;
            string sFileName = null;
            string sExt;
            string sFile;
            long nSetNameID;
            DateTime dDateStamp;
            string sAttrib;
            int nStoreMethod;
            string sStoreName;
            int nEncryptMethod;
            string sPlugIn;
            string sSubFolder;

            //Full/LongPath variables
            string sFullFileName = null;
            // The Full* values stay at these defaults (null, 0, default DateTime) when no
            // FullCatalog entry is found, and AddBaseInfo receives them that way.
            string sFullExt = null;
            long nFullId = 0;
            long sFullSetNameID = 0;
            DateTime dFullDateStamp = new DateTime();
            string sFullAttrib = null;
            int nFullStoreMethod = 0;
            string sFullStoreName = null;
            int nFullEncryptMethod = 0;
            double sFullOrigSize = 0;
            double dFullPrepSize = 0;
            string sFullSubFolder = null;
            string sDependentFolder = null;
            //Outputs
            string sFullBaseName = null;
            // Becomes true only when the Patch row tied to the catalog record names a
            // BasePatchName whose file exists under getPatchRefPath(). Every other outcome leaves
            // it false.
            bool bBaseFullInfo = false;
            long nPatchType = 0;

            double dOrigSize;
            double dPrepSize;
            string sPatchRefPath = null;
           
            string sFullP_Folder = null;
            string sFullPath = null;

            // These start as empty strings so the result's SQL fields are set even when the
            // plug-in is not SQL Server or SetNames has no row.
            string sSQLIns = "";
            string sSQLUser = "";
            string sSQLPass = "";
            string sSelSQL;
            bool bPatchFullExists = false;
            // Taken from cRestCopy.LPathID. When it is above zero, the patch-on-patch queries
            // match on cRestCopy.File or the LPathID column instead of FileName.
            long nPatchFullRcdID = 0;

            // Taken from cRestCopy.bPathID. It only decides whether the dependent-file queries
            // match on LongPathID or on Filename.
            bool bLongPath = false;
            string sFileName256;
            long nLPathID = 0;
            bool bDependent = false;
            long nDependentPatch = 0;
            string sDependentBaseName = null;
            // Assigned in both the try and the catch, so the return statement always has a value.
            Restore.UIControls.cRestore cRetVal;

            try
            {
                // One command object serves every query below. Its CommandText is replaced for
                // each step, which is why each reader is closed before the next ExecuteReader.
                OleDbCommand myOleCmd = new OleDbCommand();
                myOleCmd.Connection = oleDB;

                //Retrieve the attributes for the specified record
                nRcdID = cRestCopy.RcdID;
                bLongPath  = cRestCopy.bPathID;
                sFileName = cRestCopy.FileName;
                sFile = cRestCopy.File;
                sExt = cRestCopy.Ext;
                nSetNameID = cRestCopy.SNID;
                dDateStamp = cRestCopy.DateStamp;
                sAttrib = cRestCopy.Attrib;
                nStoreMethod = cRestCopy.StoreMethod;
                sStoreName = cRestCopy.StoreName;
                nEncryptMethod = cRestCopy.EncryptMethod;
                sSubFolder = cRestCopy.SubFolder;
                dOrigSize = cRestCopy.OrigSize;
                dPrepSize = cRestCopy.PrepSize;
                nPatchType = cRestCopy.PatchType;
                sPlugIn = cRestCopy.PlugIn;

                // A value that is non-empty, non-null and not exactly "Full" marks the record as a
                // dependent file further down.
                sDependentFolder = cRestCopy.DependentFolder;//for patching
                // When this is not empty, the patch-on-patch search is limited to FullCatalog rows
                // whose SubFolder is LIKE this value. When it is empty, the search uses ID <
                // nRcdID instead.
                sFullP_Folder = cRestCopy.FullPFolder;

                bPatchFullExists = cRestCopy.bPatchExists;
                // The record's LPathID doubles as the long-path identifier for the full entry in
                // the queries below.
                nPatchFullRcdID = cRestCopy.LPathID;

                Restore.UIControls.Manager.WriteLog("PatchType - " + nPatchType.ToString());
                Restore.UIControls.Manager.WriteLog("FileName - " + cRestCopy.FileName);
                Restore.UIControls.Manager.WriteLog("File - " + cRestCopy.File);
                Restore.UIControls.Manager.WriteLog("LPathID - " + cRestCopy.LPathID);

                // A type 1 patch needs only one answer: does its base patch file exist. No
                // FullCatalog data is read for it.
                if (nPatchType == 1)
                {
                    // Names longer than 255 characters are matched by joining Catalog to
                    // LongPaths256 and comparing SourceFolder + '\' + SourceFile with the full
                    // name. Top 1 keeps that join to one row. Both forms only accept patches with
                    // PatchStatus = 0.
                    if (sFileName.Length > 255)
                    {
                        sSelSQL = "SELECT Top 1 P.* FROM ((Patch P  LEFT JOIN [Catalog] C ON C.SetNameID = P.SetNameID AND P.FileName = C.FileName) " +
                        " LEFT JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.LPathID = C.LPathID) " +
                        " WHERE (L.SourceFolder + '\\' + L.SourceFile) = '" + sFileName.Replace("'", "''") + "' AND L.SetNameID = " + nSetNameID + " AND P.PatchStatus = 0";
                    }
                    else
                    {
                        // Single quotes are doubled so the name stays one SQL literal. For
                        // example, O'Neil.doc is written as 'O''Neil.doc'.
                        sSelSQL = "SELECT * FROM Patch WHERE FileName = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + nSetNameID + " AND PatchStatus = 0";
                    }
                    myOleCmd.CommandText = sSelSQL;
                    Restore.UIControls.Manager.WriteLog("QUERY 1 - " + myOleCmd.CommandText);
                    // The connection is opened only if it is not already open, and it is left open
                    // afterwards. The same check comes before every query.
                    if (myOleCmd.Connection.State != ConnectionState.Open)
                        myOleCmd.Connection.Open();

                    OleDbDataReader myOleReader = myOleCmd.ExecuteReader();
                    if (myOleReader.HasRows)
                    {
                        while (myOleReader.Read())
                        {
                            // Several patch rows can share one file name. Rows are read until the
                            // one whose CatalogID matches, and that row decides bBaseFullInfo.
                            if(nRcdID==myOleReader.GetInt32(myOleReader.GetOrdinal("CatalogID")))
                            {
                                // The base patch path is the patch reference path passed through
                                // AppendBS, followed by the row's BasePatchName. Only whether that
                                // file exists is recorded.
                                sFullBaseName = GarleVikUI.AppendBS(getPatchRefPath()) + myOleReader.GetString(myOleReader.GetOrdinal("BasePatchName"));
                                if (File.Exists(sFullBaseName))
                                    bBaseFullInfo = true;
                                else
                                    bBaseFullInfo = false;
                                // The loop stops at the first row whose CatalogID matches. If no
                                // row matches, the else branch has left bBaseFullInfo false.
                                break;
                            }
                            else
                                bBaseFullInfo = false;
                        }
                    }
                    else
                    {
                        bBaseFullInfo = false;
                    }
                    myOleReader.Close();
                }
                //Patch on Patch
                if (nPatchType == 2)
                {
                    // sFullP_Folder is logged before being tested, so the log shows which search
                    // form follows.
                    Restore.UIControls.Manager.WriteLog("FullPFolder - " + sFullP_Folder.ToString()); 
                    // There are four query forms: with or without a folder, each for long-path or
                    // normal records. Long-path records (nPatchFullRcdID > 0) match Filename
                    // against cRestCopy.File. Without a folder, ID < nRcdID keeps only entries
                    // catalogued before this record. ORDER BY DateStamp DESC puts the newest
                    // candidate first, and only the first row is read later.
                    if (sFullP_Folder != "")
                    {
                        if (nPatchFullRcdID > 0)
                        {
                            sSelSQL = "SELECT * FROM FullCatalog  WHERE [Filename] = '" + cRestCopy.File.Replace("'", "''") + "' AND SetNameID = " + nSetNameID + " AND SubFolder LIKE '" + sFullP_Folder.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            sSelSQL = "SELECT * FROM FullCatalog  WHERE [Filename] = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + nSetNameID + " AND SubFolder LIKE '" + sFullP_Folder.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }
                    else
                    {
                        if (nPatchFullRcdID > 0)
                        {
                            sSelSQL = "SELECT * FROM FullCatalog  WHERE [Filename] = '" + cRestCopy.File.Replace("'", "''") + "' AND SetNameID = " + nSetNameID + " AND ID < " + nRcdID + " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            sSelSQL = "SELECT * FROM FullCatalog  WHERE [Filename] = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + nSetNameID + " AND ID < " + nRcdID + " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }
                    myOleCmd.CommandText = sSelSQL;
                    Restore.UIControls.Manager.WriteLog("QUERY 2 - " + myOleCmd.CommandText);
                    if (myOleCmd.Connection.State != ConnectionState.Open)
                        myOleCmd.Connection.Open();

                    OleDbDataReader myOleReader = myOleCmd.ExecuteReader();

                    // This is the second attempt when the first query returns nothing. With a
                    // folder it compares SubFolder exactly with FirstSlash(sFullP_Folder).
                    // Long-path records now match the LPathID column to nPatchFullRcdID instead of
                    // a file name.
                    if (!myOleReader.HasRows)
                    {
                        if (sFullP_Folder != "")
                        {
                            sFullPath = FirstSlash(sFullP_Folder);
                            if (nPatchFullRcdID > 0) {
                                sSelSQL = "SELECT * FROM FullCatalog WHERE LPathID = " + nPatchFullRcdID + " AND SetNameID = " + nSetNameID + " AND SubFolder = '" + sFullPath.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                sSelSQL = "SELECT * FROM FullCatalog WHERE [Filename] = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + nSetNameID + " AND SubFolder = '" + sFullPath.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                        }
                        else
                        {
                            if (nPatchFullRcdID > 0)
                            {
                                sSelSQL = "SELECT * FROM FullCatalog WHERE LPathID = " + nPatchFullRcdID + " AND SetNameID = " + nSetNameID + " AND ID < " + nRcdID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                sSelSQL = "SELECT * FROM FullCatalog WHERE [Filename] = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + nSetNameID + " AND ID < " + nRcdID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                        }

                        // The empty reader is closed before the command gets its new text and runs
                        // again.
                        myOleReader.Close();
                        myOleCmd.CommandText = sSelSQL;
                        Restore.UIControls.Manager.WriteLog("QUERY 3 - " + myOleCmd.CommandText);
                        if (myOleCmd.Connection.State != ConnectionState.Open)
                            myOleCmd.Connection.Open();

                        myOleReader = myOleCmd.ExecuteReader();
                    }

                    // Only the first row is read, which is the newest full entry given the DESC
                    // ordering.
                    if (myOleReader.HasRows)
                    {
                        if (myOleReader.Read())
                        {
                            nLPathID = 0;
                            // nFullId is the full entry's catalog ID. It is later compared with
                            // Patch.CatalogID to find that entry's base patch.
                            nFullId = myOleReader.GetInt32(myOleReader.GetOrdinal("ID"));

                            // A NULL Filename reads LongpathID. Otherwise sFullFileName takes the
                            // stored name.
                            if (myOleReader.GetValue(myOleReader.GetOrdinal("Filename")) == System.DBNull.Value)
                            {
                                nLPathID = myOleReader.GetInt32(myOleReader.GetOrdinal("LongpathID"));
                            }
                            else
                            {
                                sFullFileName = myOleReader.GetString(myOleReader.GetOrdinal("Filename"));
                            }

                            // nLPathID keeps the LPathID column's value whichever branch ran
                            // above. That value decides whether the name is replaced from
                            // LongPaths further down.
                            nLPathID = myOleReader.GetInt32(myOleReader.GetOrdinal("LPathID"));
                            sFullExt = myOleReader.GetString(myOleReader.GetOrdinal("Extension"));
                            sFullSetNameID = myOleReader.GetInt32(myOleReader.GetOrdinal("SetNameID"));
                            dFullDateStamp = myOleReader.GetDateTime(myOleReader.GetOrdinal("DateStamp"));
                            // Attributes are stored encoded and pass through
                            // GarleVikUI.DecryptString before use.
                            sFullAttrib = GarleVikUI.DecryptString(myOleReader.GetString(myOleReader.GetOrdinal("Attributes")));

                            if (myOleReader.GetValue(myOleReader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                            {
                                nFullStoreMethod = 0;
                            }
                            else
                            {
                                nFullStoreMethod = myOleReader.GetInt32(myOleReader.GetOrdinal("StoreMethod"));
                            }

                            // StoreMethod 0, which also covers NULL as mapped above, builds the
                            // store name from the full entry's Filename plus the patch record's
                            // own extension sExt. For example, "report" with sExt "doc" gives
                            // "report.doc".
                            if (nFullStoreMethod == 0)
                            {
                                sFullStoreName = myOleReader.GetString(myOleReader.GetOrdinal("Filename")) + "." + sExt;
                            }
                            else
                            {
                                sFullStoreName = myOleReader.GetString(myOleReader.GetOrdinal("StoreName"));
                            }

                            if ((myOleReader.GetValue(myOleReader.GetOrdinal("EncryptMethod")) == System.DBNull.Value))
                            {
                                nFullEncryptMethod = 0;
                            }
                            else
                            {
                                nFullEncryptMethod = myOleReader.GetInt32(myOleReader.GetOrdinal("EncryptMethod"));
                            }

                            if ((myOleReader.GetValue(myOleReader.GetOrdinal("SubFolder")) == System.DBNull.Value))
                            {
                                sFullSubFolder = "";
                            }
                            else
                            {
                                sFullSubFolder = myOleReader.GetString(myOleReader.GetOrdinal("SubFolder"));
                            }

                            if (((myOleReader.GetValue(myOleReader.GetOrdinal("OrigSize"))) == null) || (myOleReader["OrigSize"] == System.DBNull.Value))
                            {
                                sFullOrigSize = 0;
                            }
                            else
                            {
                                sFullOrigSize = System.Convert.ToDouble(myOleReader["OrigSize"]);
                            }

                            if (((myOleReader.GetValue(myOleReader.GetOrdinal("PrepSize"))) == null) || (myOleReader["PrepSize"] == System.DBNull.Value))
                            {
                                dFullPrepSize = 0;
                            }
                            else
                            {
                                dFullPrepSize = System.Convert.ToDouble(myOleReader["PrepSize"]);
                            }
                            // The FullCatalog reader is closed here, after all its values have
                            // been copied, because the LongPaths and Patch lookups below reuse the
                            // same command.
                            myOleReader.Close();

                            //--------------------
                            Restore.UIControls.Manager.WriteLog("PatchType - " + nPatchType.ToString());
                            Restore.UIControls.Manager.WriteLog("FileName - " + cRestCopy.FileName);
                            Restore.UIControls.Manager.WriteLog("File - " + cRestCopy.File);
                            Restore.UIControls.Manager.WriteLog("LPathID - " + cRestCopy.LPathID);

                            // A positive nLPathID replaces sFullFileName with the LongPath text of
                            // the LongPaths row whose PathID matches. If no row exists, the
                            // earlier name stays.
                            if (nLPathID > 0)
                            {
                                myOleCmd.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + nLPathID;
                                Restore.UIControls.Manager.WriteLog("QUERY 4 - " + myOleCmd.CommandText);
                                if (myOleCmd.Connection.State != ConnectionState.Open)
                                    myOleCmd.Connection.Open();

                                OleDbDataReader oleLPR = myOleCmd.ExecuteReader();
                                if (oleLPR.Read())
                                {
                                    sFullFileName = oleLPR.GetString(oleLPR.GetOrdinal("LongPath"));
                                }
                                oleLPR.Close();

                            }
                         
                            // This is the same base-patch lookup as type 1, but it uses the full
                            // entry's name and matches CatalogID against nFullId. The flag
                            // therefore describes the base of the full entry, not of this patch.
                            if (sFullFileName.Length > 255)
                            {
                                sSelSQL = "SELECT Top 1 P.* FROM ((Patch P  LEFT JOIN [Catalog] C ON C.SetNameID = P.SetNameID AND P.FileName = C.FileName) " +
                                " LEFT JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.LPathID = C.LPathID) " +
                                " WHERE (L.SourceFolder + '\\' + L.SourceFile) = '" + sFullFileName.Replace("'", "''") + "' AND L.SetNameID = " + nSetNameID + " AND P.PatchStatus = 0";
                            }
                            else
                            {
                                sSelSQL = "SELECT * FROM Patch WHERE FileName = '" + sFullFileName.Replace("'", "''") + "' AND SetNameID = " + nSetNameID + " AND PatchStatus = 0";
                            }

                            myOleCmd.CommandText = sSelSQL;
                            Restore.UIControls.Manager.WriteLog("QUERY 5 - " + myOleCmd.CommandText);

                            if (myOleCmd.Connection.State != ConnectionState.Open)
                                myOleCmd.Connection.Open();

                            OleDbDataReader myOle = myOleCmd.ExecuteReader();
                            if (myOle.HasRows)
                            {
                                while (myOle.Read())
                                {
                                    
                                    if (nFullId == myOle.GetInt32(myOle.GetOrdinal("CatalogID")))
                                    {
                                        sFullBaseName = GarleVikUI.AppendBS(getPatchRefPath()) + myOle.GetString(myOle.GetOrdinal("BasePatchName"));

                                        if (File.Exists(sFullBaseName))
                                            bBaseFullInfo = true;
                                        else
                                            bBaseFullInfo = false;
                                        break;
                                    }
                                    else
                                        bBaseFullInfo = false;
                                }
                            }
                            else
                            {
                                bBaseFullInfo = false;
                            }

                            myOle.Close();
                        }
                        else
                        {
                            // HasRows was true but Read returned false. The reader is still
                            // closed, and bBaseFullInfo stays false.
                            myOleReader.Close();
                        }
                    }
                        //If there is no Full File information, then just Check to if there is a BasePatch
                    else
                    {
                        // No full entry was found, so the Patch table is searched by this record's
                        // own name. Unlike type 1, the first returned row is used without checking
                        // CatalogID.
                        myOleReader.Close();
                        if (sFileName.Length > 255)
                        {
                            sSelSQL = "SELECT Top 1 P.* FROM ((Patch P  LEFT JOIN [Catalog] C ON C.SetNameID = P.SetNameID AND P.FileName = C.FileName) " +
                            " LEFT JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.LPathID = C.LPathID) " +
                            " WHERE (L.SourceFolder + '\\' + L.SourceFile) = '" + sFileName.Replace("'", "''") + "' AND  L.SetNameID = " + nSetNameID + " AND P.PatchStatus = 0";
                        }
                        else
                        {
                            sSelSQL = "SELECT * FROM Patch WHERE FileName = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + nSetNameID + " AND PatchStatus = 0";
                        }
                        myOleCmd.CommandText = sSelSQL;
                        Restore.UIControls.Manager.WriteLog("QUERY 6 - " + myOleCmd.CommandText);
                        if (myOleCmd.Connection.State != ConnectionState.Open)
                            myOleCmd.Connection.Open();

                        OleDbDataReader myOle = myOleCmd.ExecuteReader();
                        if (myOle.HasRows)
                        {
                            if (myOle.Read())
                            {
                                sFullBaseName = GarleVikUI.AppendBS(getPatchRefPath()) + myOle.GetString(myOle.GetOrdinal("BasePatchName"));

                                if (File.Exists(sFullBaseName))
                                    bBaseFullInfo = true;
                                else
                                    bBaseFullInfo = false;
                            }
                            else
                            {
                                bBaseFullInfo = false;
                            }
                        }
                        else
                        {
                            bBaseFullInfo = false;
                        }
                        myOle.Close();

                    }
                }
                //For dependent files....
                else if (sDependentFolder != "" && sDependentFolder != null && sDependentFolder != "Full")
                {
                    bDependent = true;

                    //DependentFolder
                    if (bLongPath)
                    {
                        // Long-path dependent records match LongPathID against nPatchFullRcdID.
                        // Others match Filename. Both are limited to SubFolder LIKE the dependent
                        // folder, newest first.
                        sSelSQL = "SELECT * FROM FullCatalog WHERE LongPathID = " + nPatchFullRcdID + " AND SetNameID = " + nSetNameID + " AND SubFolder LIKE '" + sDependentFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                    }
                    else
                    {
                        sSelSQL = "SELECT * FROM FullCatalog WHERE Filename = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + nSetNameID + " AND SubFolder LIKE '" + sDependentFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                    }

                    myOleCmd.CommandText = sSelSQL;
                    Restore.UIControls.Manager.WriteLog("QUERY 7 - " + myOleCmd.CommandText);
                    if (myOleCmd.Connection.State != ConnectionState.Open)
                        myOleCmd.Connection.Open();

                    OleDbDataReader myOleReader = myOleCmd.ExecuteReader();

                    if (!myOleReader.HasRows)
                    {
                        // The fallback compares SubFolder exactly with FirstSlash of the patch
                        // folder, sFullP_Folder, not of the dependent folder.
                        sFullPath = FirstSlash(sFullP_Folder);

                        if (bLongPath)
                        {
                            sSelSQL = "SELECT * FROM FullCatalog WHERE LongPathID = " + nPatchFullRcdID + " AND SetNameID = " + nSetNameID + " AND SubFolder = '" + sFullPath.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            sSelSQL = "SELECT * FROM FullCatalog WHERE Filename = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + nSetNameID + " AND SubFolder = '" + sFullPath.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                        }

                        myOleReader.Close();
                        myOleCmd.CommandText = sSelSQL;
                        Restore.UIControls.Manager.WriteLog("QUERY 8 - " + myOleCmd.CommandText);
                        if (myOleCmd.Connection.State != ConnectionState.Open)
                            myOleCmd.Connection.Open();

                        myOleReader = myOleCmd.ExecuteReader();
                    }

                    // Only the newest row is read. If there is none, the Full* values keep their
                    // defaults and nDependentPatch stays 0, so no base patch is looked up.
                    if (myOleReader.Read())
                    {
                        nLPathID = 0;
                        // nFullId is the dependent's full entry ID. The Patch lookup below matches
                        // CatalogID against it.
                        nFullId = myOleReader.GetInt32(myOleReader.GetOrdinal("ID"));

                        if (myOleReader.GetValue(myOleReader.GetOrdinal("Filename")) == System.DBNull.Value)
                        {
                            nLPathID = myOleReader.GetInt32(myOleReader.GetOrdinal("LongpathID"));
                        }
                        else
                        {
                            sFullFileName = myOleReader.GetString(myOleReader.GetOrdinal("Filename"));
                        }
                        nLPathID = myOleReader.GetInt32(myOleReader.GetOrdinal("LPathID"));
                        sFullExt = myOleReader.GetString(myOleReader.GetOrdinal("Extension"));
                        sFullSetNameID = myOleReader.GetInt32(myOleReader.GetOrdinal("SetNameID"));
                        dFullDateStamp = myOleReader.GetDateTime(myOleReader.GetOrdinal("DateStamp"));
                        // The same decoding and NULL-to-default rules as the patch-on-patch branch
                        // apply to the dependent's full entry.
                        sFullAttrib = GarleVikUI.DecryptString(myOleReader.GetString(myOleReader.GetOrdinal("Attributes")));

                        if (myOleReader.GetValue(myOleReader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                        {
                            nFullStoreMethod = 0;
                        }
                        else
                        {
                            nFullStoreMethod = myOleReader.GetInt32(myOleReader.GetOrdinal("StoreMethod"));
                        }

                        // As above, StoreMethod 0 builds the store name from the entry's Filename
                        // plus the record's extension sExt.
                        if (nFullStoreMethod == 0)
                        {
                            sFullStoreName = myOleReader.GetString(myOleReader.GetOrdinal("Filename")) + "." + sExt;
                        }
                        else
                        {
                            sFullStoreName = myOleReader.GetString(myOleReader.GetOrdinal("StoreName"));
                        }

                        if ((myOleReader.GetValue(myOleReader.GetOrdinal("EncryptMethod")) == System.DBNull.Value))
                        {
                            nFullEncryptMethod = 0;
                        }
                        else
                        {
                            nFullEncryptMethod = myOleReader.GetInt32(myOleReader.GetOrdinal("EncryptMethod"));
                        }
                        if ((myOleReader.GetValue(myOleReader.GetOrdinal("SubFolder")) == System.DBNull.Value))
                        {
                            sFullSubFolder = "";
                        }
                        else
                        {
                            sFullSubFolder = myOleReader.GetString(myOleReader.GetOrdinal("SubFolder"));
                        }

                        if (((myOleReader.GetValue(myOleReader.GetOrdinal("OrigSize"))) == null) || (myOleReader["OrigSize"] == System.DBNull.Value))
                        {
                            sFullOrigSize = 0;
                        }
                        else
                        {
                            sFullOrigSize = System.Convert.ToDouble(myOleReader["OrigSize"]);
                        }
                        //dPrepSize
                        if (((myOleReader.GetValue(myOleReader.GetOrdinal("PrepSize"))) == null) || (myOleReader["PrepSize"] == System.DBNull.Value))
                        {
                            dFullPrepSize = 0;
                        }
                        else
                        {
                            dFullPrepSize = System.Convert.ToDouble(myOleReader["PrepSize"]);
                        }

                        // A Patch value of 1 means the dependent's full entry is itself a patch,
                        // which triggers the base-patch search below. NULL is treated as 0.
                        if (myOleReader.GetValue(myOleReader.GetOrdinal("Patch")) == System.DBNull.Value)
                        {
                            nDependentPatch = 0;
                        }
                        else
                        {
                            nDependentPatch = myOleReader.GetInt32(myOleReader.GetOrdinal("Patch"));
                        }

                      
                        //------------------preliminary patch---------------------------
                        if (sFullFileName.Length > 255)
                        {
                            sFileName256 = sFullFileName.Substring(0, 250);
                        }
                        else
                        {
                            sFileName256 = sFullFileName;
                        }
                    }
                    myOleReader.Close();

                    // Only a full entry flagged as a patch gets a base-patch lookup.
                    if (nDependentPatch == 1)
                    {
                        // The Patch table is searched by this record's own FileName, not the full
                        // entry's. Any name longer than 255 characters is cut to its first 250
                        // first.
                        if (cRestCopy.FileName.Length > 255)
                        {
                            sFileName256 = cRestCopy.FileName.Substring(0, 250);
                        }
                        else
                        {
                            sFileName256 = cRestCopy.FileName;
                        }

                        //Find the Matching Patch Record
                        sSelSQL = "SELECT * FROM Patch WHERE FileName = '" + sFileName256.Replace("'", "''") + "' AND SetNameID = " + nSetNameID + " AND PatchStatus = 0";
                        myOleCmd.CommandText = sSelSQL;
                        Restore.UIControls.Manager.WriteLog("QUERY 9 - " + myOleCmd.CommandText);
                        if (myOleCmd.Connection.State != ConnectionState.Open)
                            myOleCmd.Connection.Open();

                        myOleReader = myOleCmd.ExecuteReader();

                        if (myOleReader.HasRows)
                        {
                            while (myOleReader.Read())
                            {
                                // The loop does not stop at a match, so the last row whose
                                // CatalogID equals nFullId supplies sDependentBaseName.
                                if (nFullId == myOleReader.GetInt32(myOleReader.GetOrdinal("CatalogID")))
                                {
                                    sDependentBaseName = GarleVikUI.AppendBS(getPatchRefPath()) + myOleReader.GetString(myOleReader.GetOrdinal("BasePatchName"));
                                }
                            }
                        }
                        myOleReader.Close();
                    }
                }
                // The plug-in name is compared as an exact, case-sensitive string.
                if (sPlugIn == "Active Directory")
                {
                    string sComputerName = Environment.MachineName;
                    if (GarleVikUI.hasActDir(sComputerName))
                    {
                    }
                }
                else if (sPlugIn == "SQL Server")
                {
                    // The set's SetNames row holds the SQL instance and the encoded login for SQL
                    // Server restores.
                    sSelSQL = "SELECT * FROM SetNames WHERE ID = " + nSetNameID;
                    myOleCmd.CommandText = sSelSQL;
                    Restore.UIControls.Manager.WriteLog("QUERY 10 - " + myOleCmd.CommandText);
                    if (myOleCmd.Connection.State != ConnectionState.Open)
                        myOleCmd.Connection.Open();
                    OleDbDataReader myOleReader = myOleCmd.ExecuteReader();

                    if (myOleReader.HasRows)
                    {
                        if (myOleReader.Read())
                        {
                            // Each NULL column leaves its value as an empty string instead of
                            // failing on GetString.
                            if (myOleReader.GetValue(myOleReader.GetOrdinal("SQLInstance")) == System.DBNull.Value)
                            {
                                sSQLIns = "";
                            }
                            else
                            {
                                sSQLIns = myOleReader.GetString(myOleReader.GetOrdinal("SQLInstance"));
                            }

                            if (myOleReader.GetValue(myOleReader.GetOrdinal("SQLUser")) == System.DBNull.Value)
                            {
                                sSQLUser = "";
                            }
                            else
                            {
                                // The user and password are decoded with GarleVikUI.StringDecrypt,
                                // a different routine from the DecryptString used for attributes.
                                sSQLUser = GarleVikUI.StringDecrypt(myOleReader.GetString(myOleReader.GetOrdinal("SQLUser")));
                            }

                            if (myOleReader.GetValue(myOleReader.GetOrdinal("SQLPass")) == System.DBNull.Value)
                            {
                                sSQLPass = "";
                            }
                            else
                            {
                                sSQLPass = GarleVikUI.StringDecrypt(myOleReader.GetString(myOleReader.GetOrdinal("SQLPass")));
                            }
                        }
                    }
                    myOleReader.Close();

                    // The instance and user are logged as they are. The password is logged only as
                    // a mask, or as an empty string when there is none.
                    Restore.UIControls.Manager.WriteLog("SQLInstance - " + sSQLIns);
                    Restore.UIControls.Manager.WriteLog("SQLUser - " + sSQLUser.ToString());
                    Restore.UIControls.Manager.WriteLog("SQLPass - " + (string.IsNullOrEmpty(sSQLPass) ? "" : "********"));
                }

                //Create the Record
                cRetVal = new Restore.UIControls.cRestore(nRcdID, sFileName, sExt, sSubFolder, nSetNameID, dDateStamp, sAttrib, sFileName, nStoreMethod, sStoreName, nEncryptMethod, sPlugIn, sFile, dOrigSize, dPrepSize, nPatchType, sPatchRefPath, bPatchFullExists, sFullBaseName, nPatchFullRcdID);

                // The credentials are set after construction. They stay empty unless the SQL
                // Server branch found values.
                cRetVal.SQLInstance = sSQLIns;
                cRetVal.SQLUser = sSQLUser;
                cRetVal.SQLPass = sSQLPass;

                //If this is a PatchOnPatch, the Full and PatchFullInfo must be created
                if (nPatchType == 2 || bDependent==true)
                {
                    // Both patch-on-patch and dependent records get the full entry's details
                    // attached. For a dependent record with no FullCatalog match, these are the
                    // defaults: ID 0, null names, default DateTime and sizes of 0.
                    cRetVal.AddBaseInfo(nFullId, sFullFileName, sFullExt, sFullSubFolder, sFullSetNameID, dFullDateStamp, sFullAttrib, sFullFileName, nFullStoreMethod, sFullStoreName, nFullEncryptMethod, sFullOrigSize, dFullPrepSize, bBaseFullInfo);

                }
                else if (nPatchType == 1)
                {
                    // A type 1 record only takes the flag for whether its base patch file exists.
                    cRetVal.bBaseExists = bBaseFullInfo;
                }

                if (bDependent == true)
                {
                    // Dependent records are flagged, and the folder they were looked up in is kept
                    // for the restore.
                    cRetVal.HasDependentFile = true;
                    cRetVal.DependentFolder = sDependentFolder;
                }
                //if the whole process is done, notify...	
                cRetVal.HasFullInformation = 1;
            }
            catch (Exception bError)
            {
                // Any exception from a query, a column read, a decode or a conversion lands here.
                // The values read so far are discarded, and the result is an empty cRestore marked
                // HasFullInformation 2.
                Restore.UIControls.Manager.WriteLog("Error in PopulateRestore(cRestore) - " + bError.Message);
                cRetVal = new Restore.UIControls.cRestore();
                cRetVal.HasFullInformation = 2;
            }

            // Both paths assign cRetVal, so the caller always gets a record and checks
            // HasFullInformation to tell them apart.
            return cRetVal;
        }
        #endregion
    }
}
