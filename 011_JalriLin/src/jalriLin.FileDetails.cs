/*
 * Restores a backup catalog entry into a full restore record: it reads a partial `cRestore`,
 * queries the OleDb catalog database, and returns a new `cRestore` with base-file details
 * attached. The patch type and the dependent folder pick one of three searches. Type 1 looks in
 * `Patch` for its own base patch file. Type 2 finds the newest earlier `FullCatalog` row marked
 * `Patch = 1`, then checks that row's base patch on disk. A dependent folder finds that folder's
 * newest catalog row instead. A "SQL Server" plugin adds credentials from `SetNames`, and
 * `HasFullInformation` returns 1 on success and 2 when the outer handler caught an error.
 */
using System;
using System.Data.SqlClient;
using System.IO;


namespace JalriLin
{
    public partial class jalriLin : System.Windows.Forms.Form
    {
        #region My Helper functions

        /// <summary>
        /// Reads `cRestCopy` without changing it and returns a newly built `cRestore`. Every query
        /// runs on one `OleDbCommand` bound to `this.oleDB`. Each query opens the connection only
        /// if it is not already open, and the method never closes it.
        /// </summary>
        private Restore.UIControls.cRestore PopulateRestore(Restore.UIControls.cRestore cRestCopy)
        {
            // Logged unconditionally at the default level, unlike the query texts below, which
            // depend on `sDEVLOG`.
            Restore.UIControls.Manager.WriteLog("CALLING PopulateRestore(cRestore)...");
            string sFileName = null;
            string sExt;
            long lRcdID, lSNID;
            DateTime dtDateStamp;
            string sAttrib;
            int iStoreMethod;
            string sStoreName;
            int iEncryptMethod;
            string sSubFolder, sPlugIn;
            double dOrigSize, dPrepSize;
            string sLongPath = null, sExt2 = null;
            // Locals ending in 2 describe the catalog row chosen as the base for this copy. They
            // keep these defaults (0, null, `DateTime.MinValue`) when no such row is read, and
            // `AddBaseInfo` still receives those defaults.
            long nID = 0, lSNID2 = 0;
            DateTime dtDateStamp2;
            dtDateStamp2 = DateTime.MinValue;
            string sAttrib2 = null;
            int iStoreMethod2 = 0;
            string sStoreName2 = null;
            int iEncryptMethod2 = 0;
            string sSubFolder2 = null;
            double dOrigSize2 = 0, dPrepSize2 = 0;
            string sFullPFolder = null, sRootDir = null, sFile = null, sDRtoPut = null;
            long nPatchType;
            // `baseExists` starts false. Each search below sets it only from `File.Exists` on a
            // matched base patch path, so a missing row or file leaves it false.
            bool baseExists = false, bFull = false;
            long nLongPath = 0;
            bool bLANLAREL = false;
            string sPath;
            string sFN;
            // `nLPath` is the LongPathID value placed in the `bLANLAREL` variants of the
            // `FullCatalog` queries.
            long nLPath = 0;
            string sBasePatchName = null;
            bool bDependent = false;
            long lPatch2 = 0;
            string sDependent = null;
            string sDependentPatch = null;
            try
            {
                // These stay empty strings unless the "SQL Server" plugin branch finds a
                // `SetNames` row. They are copied onto the result in every successful case.
                string loginServer = "", loginUser = "", loginPass = "";
                // A single command object is reused, so each `CommandText` assignment replaces the
                // previous query. Every reader is closed before the next `ExecuteReader`, because
                // an OleDb connection serves only one open data reader at a time.
                System.Data.OleDb.OleDbCommand oCmd = new System.Data.OleDb.OleDbCommand();
                oCmd.Connection = this.oleDB;
                // All inputs are copied into locals first. The search branches work only from
                // these locals and from what the queries return.
                lRcdID = cRestCopy.RcdID;
                bLANLAREL = cRestCopy.bPathID;
                sFileName = cRestCopy.FileName;
                sFile = cRestCopy.File;
                sExt = cRestCopy.Ext;
                lSNID = cRestCopy.SNID;
                dtDateStamp = cRestCopy.DateStamp;
                sAttrib = cRestCopy.Attrib;
                iStoreMethod = cRestCopy.StoreMethod;
                sStoreName = cRestCopy.StoreName;
                iEncryptMethod = cRestCopy.EncryptMethod;
                sSubFolder = cRestCopy.SubFolder;
                dOrigSize = cRestCopy.OrigSize;
                dPrepSize = cRestCopy.PrepSize;
                nPatchType = cRestCopy.PatchType;
                sPlugIn = cRestCopy.PlugIn;
                sDependent = cRestCopy.DependentFolder;
                sFullPFolder = cRestCopy.FullPFolder;
                bFull = cRestCopy.bPatchExists;

                // Patch type 1: the copy's own base patch is looked up in `Patch` by file name
                // within the same set. Only rows with `PatchStatus = 0` count.
                if (nPatchType == 1)
                {
                    // `Patch` file names are matched on at most 250 characters. For example, a
                    // 300-character name is cut to its first 250, while a name of exactly 255
                    // stays whole, because the cut applies only above 255.
                    if (sFileName.Length > 255)
                        sFN = sFileName.Substring(0, 250);
                    else
                        sFN = sFileName;
                    // Single quotes are doubled inside the string literal, so a name like a'b
                    // becomes a''b in the SQL text.
                    oCmd.CommandText = "SELECT * FROM Patch WHERE FileName = '" + sFN.Replace("'", "''") + "' AND SetNameID = " + lSNID + " AND PatchStatus = 0";
                    // The full query text is written to the log only when `sDEVLOG` equals "TRUE"
                    // or "LANLAREL", ignoring case. The same check guards every later query log.
                    if (Restore.UIControls.Manager.sDEVLOG.ToUpper() == "TRUE" || Restore.UIControls.Manager.sDEVLOG.ToUpper() == "LANLAREL")
                        Restore.UIControls.Manager.WriteLog("PopulateRestore1(1) : Query - " + oCmd.CommandText, 3);
                    Restore.UIControls.Manager.WriteLog("working...", 3);

                    if (oCmd.Connection.State != System.Data.ConnectionState.Open)
                        oCmd.Connection.Open();


                    System.Data.OleDb.OleDbDataReader oleReader1 = oCmd.ExecuteReader();
                    if (oleReader1.HasRows)
                    {
                        Restore.UIControls.Manager.WriteLog("oleReader1.HasRows - true", 3);
                        while (oleReader1.Read())
                        {
                            // Only the Patch row whose CatalogID is this copy's own RcdID counts.
                            // The loop stops at that row, so it decides baseExists.
                            if (lRcdID == oleReader1.GetInt32(oleReader1.GetOrdinal("CatalogID")))
                            {
                                // The base patch path is the patch reference path passed through
                                // `GarleVikUI.AppendBS`, followed by the row's `BasePatchName`.
                                // Only that file's presence on disk sets `baseExists`.
                                sBasePatchName = GarleVikUI.AppendBS(getPatchRefPath()) + oleReader1.GetString(oleReader1.GetOrdinal("BasePatchName"));
                                if (File.Exists(sBasePatchName))
                                    baseExists = true;
                                else
                                    baseExists = false;
                                break;
                            }
                            else
                                baseExists = false;
                        }
                    }
                    else
                        baseExists = false;
                    // On this path, `baseExists` reaches the result only through `bBaseExists`
                    // further down, unless a dependent folder also routes the copy to
                    // `AddBaseInfo`.
                    oleReader1.Close();
                }
                else
                    Restore.UIControls.Manager.WriteLog("oleReader1.HasRows - false", 3);
                Restore.UIControls.Manager.WriteLog("nPatchType - " + nPatchType.ToString(), 3);
                // Patch type 2: look for the base of this copy among `FullCatalog` rows flagged
                // `Patch = 1`. `ORDER BY DateStamp DESC` makes the first row read the newest.
                if (nPatchType == 2)
                {
                    // With a full patch folder, rows are matched on `SubFolder`; without one, the
                    // search is limited to rows whose `ID` is below this copy's `RcdID`.
                    if (sFullPFolder != "")
                    {
                        // `bLANLAREL` picks matching by `LongPathID` instead of by `Filename`.
                        // This choice repeats in every `FullCatalog` query below.
                        if (bLANLAREL)
                        {
                            sPath = "SELECT * FROM FullCatalog WHERE LongPathID = " + nLPath + " AND SetNameID = " + lSNID + " AND SubFolder LIKE '" 
                                + sFullPFolder.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            sPath = "SELECT * FROM FullCatalog WHERE Filename = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + lSNID 
                                + " AND SubFolder LIKE '"
                                + sFullPFolder.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }
                    else
                    {
                        if (bLANLAREL)
                        {
                            // For example, with `RcdID` 40 only rows with ID 39 or lower qualify,
                            // and of those the one with the latest `DateStamp` is read first.
                            sPath = "SELECT * FROM FullCatalog WHERE LongPathID = " + nLPath + " AND SetNameID = " + lSNID + " AND ID < " +
                                lRcdID + " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            sPath = "SELECT * FROM FullCatalog WHERE Filename = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + lSNID + 
                                " AND ID < " + lRcdID + " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }

                    oCmd.CommandText = sPath;
                    if (Restore.UIControls.Manager.sDEVLOG.ToUpper() == "TRUE" || Restore.UIControls.Manager.sDEVLOG.ToUpper() == "LANLAREL")
                        Restore.UIControls.Manager.WriteLog("PopulateRestore1(2) : Query - " + oCmd.CommandText, 3);
                    // Any exception in the type 2 search is caught below and only logged. The
                    // method then goes on and still returns `HasFullInformation` = 1, with
                    // whatever base fields were set before the failure.
                    try
                    {
                        if (oCmd.Connection.State != System.Data.ConnectionState.Open)
                            oCmd.Connection.Open();
                        System.Data.OleDb.OleDbDataReader oleReader1 = oCmd.ExecuteReader();
                        // This first query is used only to log whether any row matched. The reader
                        // is closed in both cases, and the record itself comes from the query
                        // built next.
                        if (!oleReader1.HasRows)
                        {
                            Restore.UIControls.Manager.WriteLog("oleReader1.HasRows - false", 3);
                            oleReader1.Close();
                        }
                        else
                        {
                            oleReader1.Close();
                            Restore.UIControls.Manager.WriteLog("oleReader1.HasRows - true", 3);
                        }
                            

                        // The second query repeats the first, except that with a folder it
                        // compares `SubFolder` with `=`. The first one used `LIKE`, where any
                        // wildcard characters in the folder text widen the match.
                        if (sFullPFolder != "")
                        {
                            sRootDir = FirstSlash(sFullPFolder);
                            if (bLANLAREL)
                            {
                                sPath = "SELECT * FROM FullCatalog WHERE LongPathID = " + nLPath + " AND SetNameID = " + lSNID +
                                    " AND SubFolder = '" + sFullPFolder.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                sPath = "SELECT * FROM FullCatalog WHERE Filename = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + lSNID + 
                                    " AND SubFolder = '" + sFullPFolder.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            oCmd.CommandText = sPath;
                        }
                        else
                        {
                            if (bLANLAREL)
                            {
                                sPath = "SELECT * FROM FullCatalog WHERE LongPathID = " + nLPath + " AND SetNameID = " + lSNID + " AND ID < " +
                                    lRcdID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                sPath = "SELECT * FROM FullCatalog WHERE Filename = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + lSNID + 
                                    " AND ID < " + lRcdID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            oCmd.CommandText = sPath;
                        }
                        if (Restore.UIControls.Manager.sDEVLOG.ToUpper() == "TRUE" || Restore.UIControls.Manager.sDEVLOG.ToUpper() == "LANLAREL")
                            Restore.UIControls.Manager.WriteLog("PopulateRestore1(3) : Query - " + oCmd.CommandText, 3);
                        if (oCmd.Connection.State != System.Data.ConnectionState.Open)
                            oCmd.Connection.Open();

                        // If this query returns no rows, the code falls back further down to a
                        // `Patch` lookup by this copy's own file name.
                        oleReader1 = oCmd.ExecuteReader();
                        if (oleReader1.HasRows)
                        {
                            // Only the first, newest row is used as the base. Its ID in `nID` is
                            // later matched against `Patch.CatalogID`.
                            if (oleReader1.Read())
                            {
                                nLongPath = 0;
                                nID = oleReader1.GetInt32(oleReader1.GetOrdinal("ID"));
                                // A null `Filename` means the name is held in `LongPaths`. In that
                                // case the row's `LongpathID` is kept in `nLongPath` and resolved
                                // after this reader closes.
                                if (oleReader1.GetValue(oleReader1.GetOrdinal("Filename")) == System.DBNull.Value)
                                    nLongPath = oleReader1.GetInt32(oleReader1.GetOrdinal("LongpathID"));
                                else
                                    sLongPath = oleReader1.GetString(oleReader1.GetOrdinal("Filename"));
                                sExt2 = oleReader1.GetString(oleReader1.GetOrdinal("Extension"));
                                lSNID2 = oleReader1.GetInt32(oleReader1.GetOrdinal("SetNameID"));
                                dtDateStamp2 = oleReader1.GetDateTime(oleReader1.GetOrdinal("DateStamp"));
                                // The `Attributes` column is stored encrypted and is passed
                                // through `GarleVikUI.DecryptString` before it is kept.
                                sAttrib2 = GarleVikUI.DecryptString(oleReader1.GetString(oleReader1.GetOrdinal("Attributes")));
                                // Nullable integer columns default to 0 here and below. A null
                                // `SubFolder` becomes an empty string.
                                if (oleReader1.GetValue(oleReader1.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                                    iStoreMethod2 = 0;
                                else
                                    iStoreMethod2 = oleReader1.GetInt32(oleReader1.GetOrdinal("StoreMethod"));
                                // With `StoreMethod` 0 the store name is built as the base row's
                                // `Filename`, a dot, and this copy's extension `sExt`. Any other
                                // method uses the stored `StoreName` column.
                                if (iStoreMethod2 == 0)
                                    sStoreName2 = oleReader1.GetString(oleReader1.GetOrdinal("Filename")) + "." + sExt;
                                else
                                    sStoreName2 = oleReader1.GetString(oleReader1.GetOrdinal("StoreName"));
                                if (oleReader1.GetValue(oleReader1.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                                    iEncryptMethod2 = 0;
                                else
                                    iEncryptMethod2 = oleReader1.GetInt32(oleReader1.GetOrdinal("EncryptMethod"));
                                if (oleReader1.GetValue(oleReader1.GetOrdinal("SubFolder")) == System.DBNull.Value)
                                    sSubFolder2 = "";
                                else
                                    sSubFolder2 = oleReader1.GetString(oleReader1.GetOrdinal("SubFolder"));
                                if (oleReader1["OrigSize"] == null || oleReader1["OrigSize"] == System.DBNull.Value)
                                    dOrigSize2 = 0;
                                else
                                    dOrigSize2 = Convert.ToDouble(oleReader1["OrigSize"]);
                                if (oleReader1["PrepSize"] == null || oleReader1["PrepSize"] == System.DBNull.Value)
                                    dPrepSize2 = 0;
                                else
                                    dPrepSize2 = Convert.ToDouble(oleReader1["PrepSize"]);
                                // This applies the same 250-character cut used for `Patch` file
                                // names. If `Filename` was null, `sLongPath` is still null here
                                // and is only filled from `LongPaths` in the block that follows.
                                if (sLongPath != null && sLongPath.Length > 255)
                                    sFN = sLongPath.Substring(0, 250);
                                else
                                    sFN = sLongPath;
                                // The reader must be closed at this point, before the `LongPaths`
                                // and `Patch` queries reuse the command.
                                oleReader1.Close();
                                System.Data.OleDb.OleDbDataReader oleReader2;
                                // `nLongPath` is above 0 only when the base row had no `Filename`.
                                // The full name is then read from `LongPaths` and truncated the
                                // same way.
                                if (nLongPath > 0)
                                {
                                    oCmd.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + nLongPath;
                                    if (Restore.UIControls.Manager.sDEVLOG.ToUpper() == "TRUE" || Restore.UIControls.Manager.sDEVLOG.ToUpper() == "LANLAREL")
                                        Restore.UIControls.Manager.WriteLog("PopulateRestore1(4) : Query - " + oCmd.CommandText, 3);
                                    oleReader2 = oCmd.ExecuteReader();
                                    if (oleReader2.Read())
                                        sLongPath = oleReader2.GetString(oleReader2.GetOrdinal("LongPath"));
                                    oleReader2.Close();
                                    sFN = sLongPath.Length > 255 ? sLongPath.Substring(0, 250) : sLongPath;
                                }
                                // The base patch is looked up by the base row's name and this
                                // copy's set ID, among rows with `PatchStatus = 0`.
                                sPath = "SELECT * FROM Patch WHERE FileName = '" + sFN.Replace("'", "''") + "' AND SetNameID = " + lSNID + " AND PatchStatus = 0";
                                oCmd.CommandText = sPath;
                                if (Restore.UIControls.Manager.sDEVLOG.ToUpper() == "TRUE" || Restore.UIControls.Manager.sDEVLOG.ToUpper() == "LANLAREL")
                                    Restore.UIControls.Manager.WriteLog("PopulateRestore1(5) : Query - " + oCmd.CommandText, 3);
                                if (oCmd.Connection.State != System.Data.ConnectionState.Open)
                                    oCmd.Connection.Open();

                                oleReader2 = oCmd.ExecuteReader();
                                if (oleReader2.HasRows)
                                {
                                    while (oleReader2.Read())
                                    {
                                        // A row counts only when its `CatalogID` equals the base
                                        // row's `ID`. The loop breaks at the first match, and rows
                                        // for other catalog entries leave `baseExists` false.
                                        if (nID == oleReader2.GetInt32(oleReader2.GetOrdinal("CatalogID")))
                                        {
                                            sBasePatchName = GarleVikUI.AppendBS(getPatchRefPath()) + oleReader2.GetString(oleReader2.GetOrdinal("BasePatchName"));
                                            if (File.Exists(sBasePatchName))
                                                baseExists = true;
                                            else
                                                baseExists = false;
                                            break;
                                        }
                                        else
                                            baseExists = false;
                                    }
                                }
                                else
                                    baseExists = false;
                                oleReader2.Close();
                            }
                            else
                                oleReader1.Close();
                        }
                        else
                        {
                            // No earlier patch row was found, so the `Patch` table is searched by
                            // this copy's own file name. The first returned row is taken whatever
                            // its `CatalogID`, and the query has no `ORDER BY`.
                            oleReader1.Close();
                            if (sFileName.Length > 255)
                                sFN = sFileName.Substring(0, 250);
                            else
                                sFN = sFileName;
                            sPath = "SELECT * FROM Patch WHERE FileName = '" + sFN.Replace("'", "''") + "' AND SetNameID = " + lSNID + " AND PatchStatus = 0";
                            oCmd.CommandText = sPath;
                            if (Restore.UIControls.Manager.sDEVLOG.ToUpper() == "TRUE" || Restore.UIControls.Manager.sDEVLOG.ToUpper() == "LANLAREL")
                                Restore.UIControls.Manager.WriteLog("PopulateRestore1(6) : Query - " + oCmd.CommandText, 3);
                            if (oCmd.Connection.State != System.Data.ConnectionState.Open)
                                oCmd.Connection.Open();
                            oleReader1 = oCmd.ExecuteReader();
                            if (oleReader1.HasRows)
                            {
                                if (oleReader1.Read())
                                {
                                    sBasePatchName = GarleVikUI.AppendBS(getPatchRefPath()) + oleReader1.GetString(oleReader1.GetOrdinal("BasePatchName"));
                                    if (File.Exists(sBasePatchName))
                                        baseExists = true;
                                    else
                                        baseExists = false;
                                }
                                else
                                    baseExists = false;
                            }
                            else
                                baseExists = false;
                            oleReader1.Close();
                        }
                    }
                    catch (Exception ex)
                    {
                        // Only the message is logged, at level 3. Control falls through to the
                        // plugin handling and the result is built normally.
                        Restore.UIControls.Manager.WriteLog("error - " + ex.Message, 3);
                    }
                }
                else if (sDependent != "" && sDependent != null && sDependent != "Full")
                {
                    // This branch handles a copy that depends on another folder. It is taken only
                    // when the patch type is not 2, so a type 1 copy with a dependent folder comes
                    // here too and later gets full base info instead of just `bBaseExists`.
                    bDependent = true;
                    if (bLANLAREL)
                    {
                        // Rows are matched by `SubFolder LIKE` the dependent folder, newest first.
                        // Unlike the type 2 queries, there is no `Patch` filter.
                        sPath = "SELECT * FROM FullCatalog WHERE LongPathID = " + nLPath + " AND SetNameID = " + lSNID + " AND SubFolder LIKE '" + 
                            sDependent.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                    }
                    else
                    {
                        sPath = "SELECT * FROM FullCatalog WHERE Filename = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + lSNID + 
                            " AND SubFolder LIKE '" +
                            sDependent.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                    }
                    oCmd.CommandText = sPath;
                    if (Restore.UIControls.Manager.sDEVLOG.ToUpper() == "TRUE" || Restore.UIControls.Manager.sDEVLOG.ToUpper() == "LANLAREL")
                        Restore.UIControls.Manager.WriteLog("PopulateRestore1(7) : Query - " + oCmd.CommandText, 3);
                    if (oCmd.Connection.State != System.Data.ConnectionState.Open)
                        oCmd.Connection.Open();
                    System.Data.OleDb.OleDbDataReader oleReader1 = oCmd.ExecuteReader();
                    // If nothing matches the dependent folder, the search falls back to an exact
                    // `SubFolder` match on `FirstSlash(sFullPFolder)`. The first reader is closed
                    // before the command runs again.
                    if (!oleReader1.HasRows)
                    {
                        sRootDir = FirstSlash(sFullPFolder);
                        if (bLANLAREL)
                        {
                            sPath = "SELECT * FROM FullCatalog WHERE LongPathID = " + nLPath + " AND SetNameID = " + lSNID + " AND SubFolder = '" + 
                                sRootDir.Replace("'", "''")
                                + "' ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            sPath = "SELECT * FROM FullCatalog WHERE Filename = '" + sFileName.Replace("'", "''") + "' AND SetNameID = " + lSNID + 
                                " AND SubFolder = '" +
                                sRootDir.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                        }
                        oleReader1.Close();
                        oCmd.CommandText = sPath;
                        if (Restore.UIControls.Manager.sDEVLOG.ToUpper() == "TRUE" || Restore.UIControls.Manager.sDEVLOG.ToUpper() == "LANLAREL")
                            Restore.UIControls.Manager.WriteLog("PopulateRestore1(8) : Query - " + oCmd.CommandText, 3);
                        if (oCmd.Connection.State != System.Data.ConnectionState.Open)
                            oCmd.Connection.Open();
                        oleReader1 = oCmd.ExecuteReader();
                    }
                    // If neither query returns a row, the base fields keep their defaults.
                    // `lPatch2` then stays 0, so the patch lookup below is skipped.
                    if (oleReader1.Read())
                    {
                        nLongPath = 0;
                        nID = oleReader1.GetInt32(oleReader1.GetOrdinal("ID"));
                        if (oleReader1.GetValue(oleReader1.GetOrdinal("Filename")) == System.DBNull.Value)
                            nLongPath = oleReader1.GetInt32(oleReader1.GetOrdinal("LongpathID"));
                        else
                            sLongPath = oleReader1.GetString(oleReader1.GetOrdinal("Filename"));
                        sExt2 = oleReader1.GetString(oleReader1.GetOrdinal("Extension"));
                        lSNID2 = oleReader1.GetInt32(oleReader1.GetOrdinal("SetNameID"));
                        dtDateStamp2 = oleReader1.GetDateTime(oleReader1.GetOrdinal("DateStamp"));
                        sAttrib2 = GarleVikUI.DecryptString(oleReader1.GetString(oleReader1.GetOrdinal("Attributes")));
                        if (oleReader1.GetValue(oleReader1.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                            iStoreMethod2 = 0;
                        else
                            iStoreMethod2 = oleReader1.GetInt32(oleReader1.GetOrdinal("StoreMethod"));
                        if (iStoreMethod2 == 0)
                            sStoreName2 = oleReader1.GetString(oleReader1.GetOrdinal("Filename")) + "." + sExt;
                        else
                            sStoreName2 = oleReader1.GetString(oleReader1.GetOrdinal("StoreName"));
                        if (oleReader1.GetValue(oleReader1.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                            iEncryptMethod2 = 0;
                        else
                            iEncryptMethod2 = oleReader1.GetInt32(oleReader1.GetOrdinal("EncryptMethod"));
                        if (oleReader1.GetValue(oleReader1.GetOrdinal("SubFolder")) == System.DBNull.Value)
                            sSubFolder2 = "";
                        else
                            sSubFolder2 = oleReader1.GetString(oleReader1.GetOrdinal("SubFolder"));
                        if (oleReader1["OrigSize"] == null || oleReader1["OrigSize"] == System.DBNull.Value)
                            dOrigSize2 = 0;
                        else
                            dOrigSize2 = Convert.ToDouble(oleReader1["OrigSize"]);
                        if (oleReader1["PrepSize"] == null || oleReader1["PrepSize"] == System.DBNull.Value)
                            dPrepSize2 = 0;
                        else
                            dPrepSize2 = Convert.ToDouble(oleReader1["PrepSize"]);
                        // The `Patch` column of the chosen row decides the next step. Only a value
                        // of 1 leads to a `Patch` table lookup; null counts as 0.
                        if (oleReader1.GetValue(oleReader1.GetOrdinal("Patch")) == System.DBNull.Value)
                            lPatch2 = 0;
                        else
                            lPatch2 = oleReader1.GetInt32(oleReader1.GetOrdinal("Patch"));
                        // Here `sLongPath` is used directly. Unlike the type 2 path, there is no
                        // `LongPaths` lookup when `Filename` was null.
                        if (sLongPath.Length > 255)
                            sFN = sLongPath.Substring(0, 250);
                        else
                            sFN = sLongPath;
                        oleReader1.Close();

                    }

                    // The `Patch` lookup uses this copy's `FileName`, cut to 250 characters when
                    // over 255, and then matches rows by the base row's ID.
                    if (lPatch2 == 1)
                    {
                        if (cRestCopy.FileName.Length > 255)
                            sFN = cRestCopy.FileName.Substring(0, 250);
                        else
                            sFN = cRestCopy.FileName;
                        sPath = "SELECT * FROM Patch WHERE FileName = '" + sFN.Replace("'", "''") + "' AND SetNameID = " + lSNID + " AND PatchStatus = 0";
                        oCmd.CommandText = sPath;
                        if (Restore.UIControls.Manager.sDEVLOG.ToUpper() == "TRUE" || Restore.UIControls.Manager.sDEVLOG.ToUpper() == "LANLAREL")
                            Restore.UIControls.Manager.WriteLog("PopulateRestore1(9) : Query - " + oCmd.CommandText, 3);
                        if (oCmd.Connection.State != System.Data.ConnectionState.Open)
                            oCmd.Connection.Open();
                        oleReader1 = oCmd.ExecuteReader();
                        if (oleReader1.HasRows)
                        {
                            // The loop has no `break`. If several rows carry the matching
                            // `CatalogID`, the last one read decides `sDependentPatch` and
                            // `baseExists`.
                            while (oleReader1.Read())
                            {
                                if (nID == oleReader1.GetInt32(oleReader1.GetOrdinal("CatalogID")))
                                {
                                    sDependentPatch = GarleVikUI.AppendBS(getPatchRefPath()) + oleReader1.GetString(oleReader1.GetOrdinal("BasePatchName"));
                                    baseExists = File.Exists(sDependentPatch);
                                }
                            }
                        }
                        oleReader1.Close();
                    }
                }
                if (sPlugIn == "Active Directory")
                {
                    
                    string sWindowsName = System.Environment.MachineName;
                    if (GarleVikUI.hasActDir(sWindowsName))
                    {
                    }
                }
                else if (sPlugIn == "SQL Server")
                {
                    // The "SQL Server" plugin reads the connection details stored on the
                    // `SetNames` row whose `ID` is this copy's set ID.
                    oCmd.CommandText = "SELECT * FROM SetNames WHERE ID = " + lSNID;
                    if (Restore.UIControls.Manager.sDEVLOG.ToUpper() == "TRUE" || Restore.UIControls.Manager.sDEVLOG.ToUpper() == "LANLAREL")
                        Restore.UIControls.Manager.WriteLog("PopulateRestore1(10) : Query - " + oCmd.CommandText, 3);
                    if (oCmd.Connection.State != System.Data.ConnectionState.Open)
                        oCmd.Connection.Open();
                    System.Data.OleDb.OleDbDataReader oleReader1 = oCmd.ExecuteReader();
                    if (oleReader1.HasRows)
                    {
                        if (oleReader1.Read())
                        {
                            // A null column gives an empty string. The user name and password are
                            // passed through `GarleVikUI.DecryptString`, but the instance name is
                            // kept as stored.
                            if (oleReader1.GetValue(oleReader1.GetOrdinal("SQLInstance")) == System.DBNull.Value)
                                loginServer = "";
                            else
                                loginServer = oleReader1.GetString(oleReader1.GetOrdinal("SQLInstance"));
                            if (oleReader1.GetValue(oleReader1.GetOrdinal("SQLUser")) == System.DBNull.Value)
                                loginUser = "";
                            else
                                loginUser = GarleVikUI.DecryptString(oleReader1.GetString(oleReader1.GetOrdinal("SQLUser")));
                            if (oleReader1.GetValue(oleReader1.GetOrdinal("SQLPass")) == System.DBNull.Value)
                                loginPass = "";
                            else
                                loginPass = GarleVikUI.DecryptString(oleReader1.GetString(oleReader1.GetOrdinal("SQLPass")));
                        }
                    }
                    oleReader1.Close();
                }
                // The result is a new object built from the copied values plus the resolved
                // `sBasePatchName` and the copy's `LPathID`, with the file name passed in two
                // argument positions.
                Restore.UIControls.cRestore cRest = new Restore.UIControls.cRestore(lRcdID, sFileName, sExt, sSubFolder, lSNID, dtDateStamp, sAttrib
                    , sFileName, iStoreMethod, sStoreName, iEncryptMethod, sPlugIn, sFile, dOrigSize, dPrepSize, nPatchType, sDRtoPut,
                    bFull, sBasePatchName, cRestCopy.LPathID);
                cRest.SQLInstance = loginServer;
                cRest.SQLUser = loginUser;
                cRest.SQLPass = loginPass;
                // Base-row details go onto the result for type 2 or for a dependent copy. For
                // example, a type 1 copy with a dependent folder of "Week2" takes this branch,
                // while a type 1 copy with no dependent folder only gets the `baseExists` flag.
                if (nPatchType == 2 || bDependent)
                {
                    cRest.AddBaseInfo(nID, sLongPath, sExt2, sSubFolder2, lSNID2, dtDateStamp2, sAttrib2, sLongPath, iStoreMethod2,
                        sStoreName2, iEncryptMethod2, dOrigSize2, dPrepSize2, baseExists);
                }
                else if (nPatchType == 1)
                {
                    cRest.bBaseExists = baseExists;
                }
                // `DependentFolder` keeps the text the copy supplied. It is set only when the
                // dependent branch ran, meaning a non-empty value other than "Full".
                if (bDependent == true)
                {
                    cRest.HasDependentFile = true;
                    cRest.DependentFolder = sDependent;
                }

                // A value of 1 marks a successfully built record. The failure result below uses 2,
                // so callers can tell the two cases apart by this field alone.
                cRest.HasFullInformation = 1;
                return (cRest);
            }
            catch (Exception ex)
            {
                    // `bSilentInterface` chooses between writing the error to the log at level 0
                    // and showing it in a message box.
                    if (bSilentInterface)
                        Restore.UIControls.Manager.WriteLog("ERROR in retrieving file information from the FullCatalog, Error Information: " + ex.Message, 0);
                    else
                        System.Windows.Forms.MessageBox.Show("ERROR in retrieving file information from the FullCatalog, Error Information: " + ex.Message);
                // On failure the caller receives an empty `cRestore` whose only set field is
                // `HasFullInformation` = 2. None of the values read before the error are carried
                // over.
                Restore.UIControls.cRestore cRest = new Restore.UIControls.cRestore();
                cRest.HasFullInformation = 2;
                return (cRest);
            }
        }
        #endregion
    }
}
