/*
 * Gathers the restore details for one catalog item from a SQL Server database, and provides query
 * helpers that run against either an Access database over OleDb or SQL Server.
 * PopulateRestore_SQLDB reads the caller's cRestore and runs every query through one SqlCommand on
 * the shared sqlConn, reopening it through InitiateConnection when it is not open. Depending on
 * PatchType and DependentFolder, it looks up the base FullCatalog row, any LongPaths entry and the
 * Patch table, then checks on disk whether the base patch file exists. For the "SQL Server"
 * plug-in it also reads the instance and credentials from SetNames, and it returns a new cRestore
 * whose HasFullInformation flag reports success or failure. The schema and query helpers open a
 * new connection from _ConnString on each call and choose the provider by Manager.DBType.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.IO;
using Microsoft.Win32;
using System.Diagnostics;
using System.Security;
using System.Text;
using Restore.UIControls;

namespace JalriLin
{
    public partial class jalriLin : Form
    {
        #region rov restore functions      
        /// <summary>
        /// SQLDB only
        /// Looks up the base and dependent file information of a restore item
        /// </summary>
        private cRestore PopulateRestore_SQLDB(cRestore cRestCopy)
        {
            // The method works in four stages. It copies the fields out of cRestCopy, runs the
            // base-file lookups for PatchType 1, PatchType 2 or a dependent folder, reads the SQL
            // plug-in credentials, and then builds the result from what those stages found.
            Manager.WriteLog("CALLING PopulateRestore_SQLDB(cRestore)...");
            string fName = null;
            string fExtension;
            long lID;
            long lSetNameID; DateTime dtDatestamp;
            string strAttrib = null;
            string strStoreName = null;
            int iEncryptMethod;
            string strFilename = null;
            int iStoreMethod;
            string strStoreLoc = null;
            string strCopySubFolder;
            double dbOrigSize;
            double dbPrepSize;
            string fExtension2 = null;
            // lLongPathID receives the ID column of the base FullCatalog row. It is compared with
            // Patch.CatalogID and passed to AddBaseInfo as the base record ID, and it stays 0 when
            // no base row is read.
            long lLongPathID = 0;
            int iSetNameID = 0;
            DateTime dtDatestamp2 = new DateTime();
            string strAttrib2 = null;
            int iStoreMethod2 = 0;
            string strStoreName2 = null;
            int iEncryptMethod2 = 0;
            string strSSubFolder = null;
            double dbOrigSize2 = 0;
            double dbPrepSize2 = 0;
            string strBasePatchPath = null;
            string strFFolder = null;
            string strFullPFolder = null;
            string strMachine;
            string strCmd;
            // lPatch is set only in the dependent-folder branch, from the base row's Patch column.
            // Only the value 1 leads to the Patch table lookup there.
            long lPatchType; long lPatch = 0;
            bool bHasPatchBaseExists = false;
            bool bPathID = false;
            // lLongPathID1 starts at 0 and is still 0 when the path-ID forms of the FullCatalog
            // queries are built. It is set later only when a base row's Filename is null, and it
            // then keys the LongPaths lookup.
            long lLongPathID1 = 0;
            // bBasePatchExists ends up true only when a matching Patch row names a BasePatchName
            // file that File.Exists finds under the patch reference path. Every other outcome
            // leaves it false.
            bool bBasePatchExists = false;
            string strPlugIn;
            string longPath2;
            long lCatalogID = 0;
            // bDependent is set only in the dependent-folder branch. It decides whether
            // AddBaseInfo runs for a non-FullPatch item and whether the result is marked as having
            // a dependent file.
            bool bDependent = false;
            string strDependentFolder = null;
            string strPatchFile = null;
            cRestore cFileRest;
            #region SQLINFO
            // These three stay empty unless the plug-in is exactly "SQL Server" and the item's
            // SetNames row holds values. They are copied onto the result either way.
            string dbInstance = "";
            string dbUsername = "";
            string dbPassword = "";
            #endregion
            try
            {
                // This one command object carries every query in the method. Each new CommandText
                // replaces the previous one, and each reader must be closed before the next
                // ExecuteReader.
                SqlCommand cmd;
                cmd = new SqlCommand();
                // Any connection state other than Open, such as Closed or Broken, sends control to
                // InitiateConnection before the command is attached.
                if (sqlConn.State != ConnectionState.Open)
                { InitiateConnection(); }
                cmd.Connection = sqlConn;
                // lID is this item's catalog record ID. For a base (PatchType 1) it must equal
                // Patch.CatalogID. For a FullPatch with no FullPFolder, it limits the base search
                // to FullCatalog rows with a lower ID.
                lID = cRestCopy.RcdID;
                // The caller's cRestore is only read here; a new cRestore is built and returned,
                // so the caller must use the return value.
                bPathID = cRestCopy.bPathID;
                fName = cRestCopy.FileName;
                strFFolder = cRestCopy.File;
                fExtension = cRestCopy.Ext;
                lSetNameID = cRestCopy.SNID;
                dtDatestamp = cRestCopy.DateStamp;
                strAttrib = cRestCopy.Attrib;
                iStoreMethod = cRestCopy.StoreMethod;
                strStoreLoc = cRestCopy.StoreName;
                iEncryptMethod = cRestCopy.EncryptMethod;
                strCopySubFolder = cRestCopy.SubFolder;
                dbOrigSize = cRestCopy.OrigSize;
                dbPrepSize = cRestCopy.PrepSize;
                lPatchType = cRestCopy.PatchType;
                strPlugIn = cRestCopy.PlugIn;
                strDependentFolder = cRestCopy.DependentFolder;

                // FullPFolder chooses how the FullPatch base is found. A non-empty or null value
                // searches by SubFolder, while an empty string searches by rows with an ID below
                // lID.
                strFullPFolder = cRestCopy.FullPFolder;
                //** Check for associated base files
                bHasPatchBaseExists = cRestCopy.bPatchExists;

                // PatchType values other than 1 and 2 skip both patch branches and can only reach
                // the dependent-folder test.
                Manager.WriteLog("PatchType - " + lPatchType.ToString());
                if (lPatchType == 1)
                {
                    // It is a base - check for any FullPatches associated
                    if (fName.Length > 255)
                    {
                        // A name longer than 255 characters is cut to its first 250. For example,
                        // 300 characters become 250 and 256 become 250, while a name of exactly
                        // 255 is kept whole. The Patch match then finds only rows whose FileName
                        // equals that same string.
                        longPath2 = fName.Substring(0, 250);
                    }
                    else
                    {
                        longPath2 = fName;
                    }
                    // Query(1) keeps only PatchStatus = 0 rows in the same set. Single quotes are
                    // doubled for the N'' literal, so a name like it's.txt is sent as it''s.txt.
                    strCmd = @"SELECT * FROM Patch WHERE [FileName] = N'" + longPath2.Replace("'", "''") + "' AND SetNameID = " + lSetNameID + " AND PatchStatus = 0";
                    cmd.CommandText = strCmd;
                    Manager.WriteLog("Query(1) - " + cmd.CommandText);
                    // This reader holds the shared connection until it is closed after the loop;
                    // no other command can run on sqlConn until then.
                    SqlDataReader sqlReader = cmd.ExecuteReader();
                    if (sqlReader.HasRows)
                    {
                        // Rows are read until the one whose CatalogID matches; the loop stops
                        // there, so that row decides bBasePatchExists.
                        while (sqlReader.Read())
                        {
                            // GetInt64 needs CatalogID to be a bigint column. Another type throws,
                            // and the outer catch then returns the HasFullInformation = 2 result.
                            lCatalogID = sqlReader.GetInt64(sqlReader.GetOrdinal("CatalogID"));

                            if (lID == lCatalogID)
                            {
                                // The full path is the patch reference path from getPatchRefPath,
                                // passed through GarleVikUI.AppendBS, followed by the row's
                                // BasePatchName.
                                strBasePatchPath = GarleVikUI.AppendBS(getPatchRefPath()) + sqlReader.GetString(sqlReader.GetOrdinal("BasePatchName"));

                                // File.Exists returns false, rather than throwing, for a missing
                                // file, an empty path or a path it cannot check.
                                if (File.Exists(strBasePatchPath)) { bBasePatchExists = true; }
                                else
                                {
                                    bBasePatchExists = false;
                                }
                                break;
                            }
                            else
                            {
                                // A row with a different CatalogID resets the flag and the loop
                                // moves on. If no row matches, the flag ends false.
                                bBasePatchExists = false;
                            }
                        }
                    }
                    else
                    {
                        bBasePatchExists = false;
                    }
                    // The reader is closed here so that the later queries in this method can use
                    // the same connection.
                    sqlReader.Close();
                }
                // This is a separate if, not else-if, so the dependent-folder branch below runs
                // only when PatchType is not 2, even when PatchType is 1.
                if (lPatchType == 2)
                {
                    // It is a FullPatch - need to find base file
                    // Determine what lID we are looking for.
                    if (strFullPFolder != "")
                    {
                        // lLongPathID1 is still 0 at this point, so the path-ID form of the query
                        // matches LongPathID = 0.
                        if (bPathID)
                        { strCmd = @"SELECT * FROM FullCatalog WHERE LongPathID = " + lLongPathID1 + " AND SetNameID = " + lSetNameID + " AND SubFolder LIKE '" + (strFullPFolder ?? "").Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC"; }
                        else
                        {
                            // The Filename form matches the FullPatch item's own name. The newest
                            // DateStamp comes first, and only rows flagged Patch = 1 count as a
                            // base.
                            strCmd = @"SELECT * FROM FullCatalog WHERE [Filename] = N'" + fName.Replace("'", "''") + "' AND SetNameID = " + lSetNameID + " AND SubFolder LIKE '" + (strFullPFolder ?? "").Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }
                    else
                    {
                        if (bPathID)
                        { strCmd = @"SELECT * FROM FullCatalog WHERE LongPathID = " + lLongPathID1 + " AND SetNameID = " + lSetNameID + " AND ID < " + lID + " AND Patch = 1 ORDER BY DateStamp DESC"; }
                        else
                        {
                            // Rows with an ID below lID are searched, and ORDER BY DateStamp DESC
                            // puts the newest of them first. For example, with lID 500 a row with
                            // ID 480 qualifies but a row with ID 520 does not.
                            strCmd = @"SELECT * FROM FullCatalog WHERE [Filename] = N'" + fName.Replace("'", "''") + "' AND SetNameID = " + lSetNameID + " AND ID < " + lID + " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }
                    // strCmd holds one of the four query forms chosen above, depending on
                    // FullPFolder and bPathID.
                    cmd.CommandText = strCmd;
                    Manager.WriteLog("Query(2) - " + cmd.CommandText);
                    // HasRows is tested before reading, so an empty result can be replaced by the
                    // fallback query.
                    SqlDataReader sqlReader = cmd.ExecuteReader();
                    // Fallback query: retry with FirstSlash applied to the folder, or repeat the
                    // ID < lID search when no folder is set. The first reader must be closed
                    // before the next ExecuteReader because one connection allows only one open
                    // reader.
                    if (!sqlReader.HasRows)
                    {
                        // A null FullPFolder first ran the SubFolder LIKE '' query, because null
                        // is not equal to "". If that finds nothing, IsNullOrEmpty routes it here
                        // to the ID < lID form.
                        if (!string.IsNullOrEmpty(strFullPFolder))
                        {
                            // The FirstSlash result is compared with SubFolder using equality
                            // rather than LIKE in this retry. Its quotes are doubled the same way
                            // as the other literals.
                            string strSubSubFolder = FirstSlash(strFullPFolder);

                            if (bPathID)
                            {
                                strCmd = @"SELECT * FROM FullCatalog WHERE LongPathID = " + lLongPathID1 + " AND SetNameID = " + lSetNameID + " AND SubFolder = '" + strSubSubFolder.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                strCmd = @"SELECT * FROM FullCatalog WHERE [Filename] = N'" + fName.Replace("'", "''") + "' AND SetNameID = " + lSetNameID + " AND SubFolder = '" + strSubSubFolder.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                        }
                        else
                        {
                            if (bPathID)
                            {
                                // This repeats the ID < lID search from the first attempt, so a
                                // miss there normally misses here as well. The result then falls
                                // to the no-base branch below.
                                strCmd = @"SELECT * FROM FullCatalog WHERE LongPathID = " + lLongPathID1 + " AND SetNameID = " + lSetNameID + " AND ID < " + lID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                strCmd = @"SELECT * FROM FullCatalog WHERE [Filename] = N'" + fName.Replace("'", "''") + "' AND SetNameID = " + lSetNameID + " AND ID < " + lID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                        }
                        sqlReader.Close();
                        cmd.CommandText = strCmd;
                        Manager.WriteLog("Query(3) - " + cmd.CommandText);
                        // sqlReader now refers to the fallback reader, and all later reads and
                        // closes in this branch use it.
                        sqlReader = cmd.ExecuteReader();
                    }
                    // Only the first, newest row is used as the base.
                    if (sqlReader.HasRows)
                    {
                        // Read moves to the first row, which is the newest DateStamp because of
                        // the ORDER BY. Later rows are never read.
                        if (sqlReader.Read())
                        {
                            // lLongPathID1 is reset so that only a null Filename in this row sets
                            // it. The value used in the earlier WHERE clauses plays no further
                            // part.
                            lLongPathID1 = 0;
                            // The base row's ID becomes the key that Patch.CatalogID must match in
                            // Query(5).
                            lLongPathID = sqlReader.GetInt64(sqlReader.GetOrdinal("ID"));
                            Manager.WriteLog("PopulateRestore_SQLDB(1)" + lLongPathID.ToString());
                            // A null Filename means the name is stored in LongPaths; LongpathID is
                            // kept so the full path can be read after this reader closes.
                            if (sqlReader.GetValue(sqlReader.GetOrdinal("Filename")) == System.DBNull.Value)
                            {
                                Manager.WriteLog("PopulateRestore_SQLDB(2)" + lLongPathID.ToString());

                                lLongPathID1 = sqlReader.GetInt64(sqlReader.GetOrdinal("LongpathID"));
                                Manager.WriteLog("PopulateRestore_SQLDB(3)" + lLongPathID1.ToString());
                            }
                            else
                            {
                                Manager.WriteLog("PopulateRestore_SQLDB(4)" + lLongPathID1.ToString());
                                strFilename = sqlReader.GetString(sqlReader.GetOrdinal("Filename"));
                                Manager.WriteLog("PopulateRestore_SQLDB(5)" + strFilename);
                            }
                            // Extension is read with GetString, which throws on DBNull. A null
                            // Extension therefore ends in the catch block with HasFullInformation
                            // = 2.
                            fExtension2 = sqlReader.GetString(sqlReader.GetOrdinal("Extension"));
                            Manager.WriteLog("PopulateRestore_SQLDB(6)" + fExtension2);
                            // SetNameID is read as Int32 here and widened to long when passed to
                            // AddBaseInfo.
                            iSetNameID = sqlReader.GetInt32(sqlReader.GetOrdinal("SetNameID"));
                            Manager.WriteLog("PopulateRestore_SQLDB(7)" + iSetNameID.ToString());
                            dtDatestamp2 = sqlReader.GetDateTime(sqlReader.GetOrdinal("DateStamp"));
                            Manager.WriteLog("PopulateRestore_SQLDB(8)" + dtDatestamp2.ToString());
                            // The Attributes column is passed through GarleVikUI.DecryptString
                            // before it is stored as the base row's attributes.
                            strAttrib2 = GarleVikUI.DecryptString(sqlReader.GetString(sqlReader.GetOrdinal("Attributes")));

                            Manager.WriteLog("PopulateRestore_SQLDB(9)" + strAttrib2.ToString());
                            // A null StoreMethod is treated as 0, which selects the
                            // Filename-plus-extension store name below.
                            if (sqlReader.GetValue(sqlReader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                            {
                                iStoreMethod2 = 0;
                            }
                            else
                            {
                                iStoreMethod2 = sqlReader.GetInt32(sqlReader.GetOrdinal("StoreMethod"));
                            }
                            Manager.WriteLog("PopulateRestore_SQLDB(5)" + iStoreMethod2.ToString());
                            if (iStoreMethod2 == 0)
                            {
                                // StoreMethod 0 stores the file under its own name plus the
                                // restore item's extension, e.g. "report" and "doc" give
                                // "report.doc". This needs Filename to be non-null.
                                strStoreName2 = sqlReader.GetString(sqlReader.GetOrdinal("Filename")) + "." + fExtension;
                            }
                            else
                            {
                                // Any nonzero StoreMethod takes the StoreName column as it is; a
                                // null there throws and goes to the catch block.
                                strStoreName2 = sqlReader.GetString(sqlReader.GetOrdinal("StoreName"));
                            }
                            Manager.WriteLog("PopulateRestore_SQLDB(6)" + strStoreName2);
                            // A null EncryptMethod is treated as 0, the same as a null
                            // StoreMethod.
                            if (sqlReader.GetValue(sqlReader.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                            {
                                iEncryptMethod2 = 0;
                            }
                            else
                            {
                                iEncryptMethod2 = sqlReader.GetInt32(sqlReader.GetOrdinal("EncryptMethod"));
                            }
                            // A null SubFolder becomes an empty string, so AddBaseInfo never
                            // receives null for it from this branch.
                            if (sqlReader.GetValue(sqlReader.GetOrdinal("SubFolder")) == System.DBNull.Value)
                            {
                                strSSubFolder = "";
                            }
                            else
                            {
                                strSSubFolder = sqlReader.GetString(sqlReader.GetOrdinal("SubFolder"));
                            }
                            if ((sqlReader["OrigSize"] == null) || sqlReader["OrigSize"] == System.DBNull.Value)
                            {
                                dbOrigSize2 = 0;
                            }
                            else
                            {
                                dbOrigSize2 = Convert.ToDouble(sqlReader["OrigSize"]);
                            }
                            // PrepSize follows the same rule as OrigSize, with SQL null mapped to
                            // 0.
                            if ((sqlReader["PrepSize"] == null) || sqlReader["PrepSize"] == System.DBNull.Value)
                            {
                                dbPrepSize2 = 0;
                            }
                            else
                            {
                                dbPrepSize2 = Convert.ToDouble(sqlReader["PrepSize"]);
                            }

                            // strFilename is still null here when Filename was null in the row;
                            // longPath2 is then cut from the long path after the LongPaths query.
                            if (strFilename != null && strFilename.Length > 255)
                            {
                                // The same 250-character cut as the base branch is applied to the
                                // base row's Filename.
                                longPath2 = strFilename.Substring(0, 250);
                            }
                            else
                            {
                                longPath2 = strFilename;
                            }

                            // The reader is closed before the LongPaths query because the shared
                            // connection can hold only one open reader.
                            sqlReader.Close();
                            // Replaces strFilename with the full long path, and longPath2, which the
                            // Patch lookup uses, is cut from it.
                            if (lLongPathID1 > 0)
                            {
                                // PathID is the LongPaths key taken from the base row's LongpathID
                                // column.
                                strCmd = @"SELECT * FROM LongPaths WHERE PathID = " + lLongPathID1;
                                cmd.CommandText = strCmd;
                                Manager.WriteLog("Query(4) - " + cmd.CommandText);
                                SqlDataReader sqlReader2 = cmd.ExecuteReader();

                                // If no LongPaths row exists, strFilename and longPath2 stay null.
                                // Replace then throws in the Patch query below, and the catch
                                // block returns the HasFullInformation = 2 result.
                                if (sqlReader2.Read())
                                {
                                    strFilename = sqlReader2.GetString(sqlReader2.GetOrdinal("LongPath"));
                                    // A 400-character long path, for example, gives a
                                    // 250-character longPath2 for the Patch lookup, while
                                    // strFilename keeps all 400 characters for AddBaseInfo.
                                    longPath2 = strFilename.Length > 255 ? strFilename.Substring(0, 250) : strFilename;
                                }
                                sqlReader2.Close();
                            }
                            // The Patch table is looked up by the base file name, and a row counts
                            // only if its CatalogID equals the base row's ID.
                            strCmd = @"SELECT * FROM Patch WHERE [FileName] = N'" + longPath2.Replace("'", "''") + "' AND SetNameID = " + lSetNameID + " AND PatchStatus = 0";
                            // Query(5) filters on the restore item's SetNameID, not on the
                            // iSetNameID read from the base row.
                            cmd.CommandText = strCmd;
                            Manager.WriteLog("Query(5) - " + cmd.CommandText);
                            SqlDataReader sqlReader3 = cmd.ExecuteReader();
                            if (sqlReader3.HasRows)
                            {
                                while (sqlReader3.Read())
                                {
                                    // Matching is against the base row's ID (lLongPathID), not the
                                    // FullPatch item's own lID as in the PatchType 1 branch.
                                    if (lLongPathID == sqlReader3.GetInt64(sqlReader3.GetOrdinal("CatalogID")))
                                    {
                                        strBasePatchPath = GarleVikUI.AppendBS(getPatchRefPath()) + sqlReader3.GetString(sqlReader3.GetOrdinal("BasePatchName"));

                                        if (File.Exists(strBasePatchPath))
                                        {
                                            bBasePatchExists = true;
                                        }
                                        else
                                        {
                                            bBasePatchExists = false;
                                        }
                                        // The loop stops at the first matching CatalogID, so later
                                        // rows cannot change the result.
                                        break;
                                    }
                                    else
                                    {
                                        bBasePatchExists = false;
                                    }
                                }
                            }
                            else
                            {
                                bBasePatchExists = false;
                            }
                            // The reader is closed so that the SetNames query for the SQL Server
                            // plug-in can run afterwards.
                            sqlReader3.Close();
                        }
                        else
                        {
                            // If HasRows was true but Read still returns false, the reader is
                            // closed and every base field keeps its default.
                            sqlReader.Close();
                        }
                    }
                    else
                    {
                        // No base row exists; the FullPatch item's own name is looked up in Patch
                        // and only the first row is checked, without comparing CatalogID.
                        sqlReader.Close();

                        // With no base row, the FullPatch item's own name is cut to 250 characters
                        // when longer than 255 and used as the Patch key.
                        if (fName.Length > 255)
                        {
                            longPath2 = fName.Substring(0, 250);
                        }
                        else
                        {
                            longPath2 = fName;
                        }
                        // Query(6) uses the same Patch filter as Query(1). Because CatalogID is
                        // not compared here, any PatchStatus = 0 row with this name and set
                        // counts.
                        strCmd = @"SELECT * FROM Patch WHERE [FileName] = N'" + longPath2.Replace("'", "''") + "' AND SetNameID = " + lSetNameID + " AND PatchStatus = 0";
                        cmd.CommandText = strCmd;
                        Manager.WriteLog("Query(6) - " + cmd.CommandText);
                        SqlDataReader sqlReader2 = cmd.ExecuteReader();
                        if (sqlReader2.HasRows)
                        {
                            if (sqlReader2.Read())
                            {
                                strBasePatchPath = GarleVikUI.AppendBS(getPatchRefPath()) + sqlReader2.GetString(sqlReader2.GetOrdinal("BasePatchName"));

                                if (File.Exists(strBasePatchPath)) { bBasePatchExists = true; }
                                else
                                {
                                    bBasePatchExists = false;
                                }
                            }
                            else
                            {
                                bBasePatchExists = false;
                            }
                        }
                        else
                        {
                            bBasePatchExists = false;
                        }
                        // AddBaseInfo still runs for this PatchType 2 item later. With no base
                        // row, it receives ID 0, a null name and default values along with this
                        // flag.
                        sqlReader2.Close();
                    }
                }
                else if ((strDependentFolder != "") && (strDependentFolder != null) && (strDependentFolder != "Full"))
                {
                    // This branch runs when PatchType is not 2 and DependentFolder is set to
                    // anything other than "Full". For example, "Sub1" qualifies, while "", null
                    // and "Full" do not.
                    bDependent = true;
                    if (bPathID)
                    {
                        // Unlike the FullPatch queries, these have no Patch = 1 filter, so any row
                        // in the dependent folder qualifies. The newest DateStamp comes first.
                        strCmd = @"SELECT * FROM FullCatalog WHERE LongPathID = " + lLongPathID1 + " AND SetNameID = " + lSetNameID + " AND SubFolder LIKE '" + strDependentFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                    }
                    else
                    {
                        strCmd = @"SELECT * FROM FullCatalog WHERE [Filename] = N'" + fName.Replace("'", "''") + "' AND SetNameID = " + lSetNameID + " AND SubFolder LIKE '" + strDependentFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                    }

                    cmd.CommandText = strCmd;
                    Manager.WriteLog("Query(7) - " + cmd.CommandText);
                    SqlDataReader sqlReader = cmd.ExecuteReader();
                    // A miss on the dependent folder is retried with the exact SubFolder from
                    // FirstSlash, on the same connection.
                    if (!sqlReader.HasRows)
                    {
                        // If the dependent folder finds nothing, the search repeats with
                        // FirstSlash of FullPFolder. FullPFolder is not null-checked on this path.
                        string strSubFolder = FirstSlash(strFullPFolder);

                        if (bPathID)
                        {
                            strCmd = @"SELECT * FROM FullCatalog WHERE LongPathID = " + lLongPathID1 + " AND SetNameID = " + lSetNameID + " AND SubFolder = '" + strSubFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";

                        }
                        else
                        {
                            strCmd = @"SELECT * FROM FullCatalog WHERE [Filename] = N'" + fName.Replace("'", "''") + "' AND SetNameID = " + lSetNameID + " AND SubFolder = '" + strSubFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";

                        }
                        // The first reader is closed before the retry runs, because the connection
                        // holds only one open reader.
                        sqlReader.Close();
                        cmd.CommandText = strCmd;
                        Manager.WriteLog("Query(8) - " + cmd.CommandText);
                        sqlReader = cmd.ExecuteReader();
                    }
                    // When no row is found lPatch stays 0, the patch lookup is skipped, and this
                    // reader is left open.
                    if (sqlReader.Read())
                    {
                        // lLongPathID1 is reset as in the FullPatch branch, so it ends nonzero
                        // only when this row's Filename is null.
                        lLongPathID1 = 0;
                        lLongPathID = sqlReader.GetInt64(sqlReader.GetOrdinal("ID"));
                        if (sqlReader.GetValue(sqlReader.GetOrdinal("Filename")) == System.DBNull.Value)
                        {
                            lLongPathID1 = sqlReader.GetInt64(sqlReader.GetOrdinal("LongpathID"));
                        }
                        else
                        {
                            // A non-null Filename is kept as the base name. In this branch no
                            // LongPaths lookup follows for a null one.
                            strFilename = sqlReader.GetString(sqlReader.GetOrdinal("Filename"));
                        }
                        fExtension2 = sqlReader.GetString(sqlReader.GetOrdinal("Extension"));
                        iSetNameID = sqlReader.GetInt32(sqlReader.GetOrdinal("SetNameID"));
                        dtDatestamp2 = sqlReader.GetDateTime(sqlReader.GetOrdinal("DateStamp"));
                        strAttrib2 = GarleVikUI.DecryptString(sqlReader.GetString(sqlReader.GetOrdinal("Attributes")));

                        if (sqlReader.GetValue(sqlReader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                        {
                            iStoreMethod2 = 0;
                        }
                        else
                        {
                            iStoreMethod2 = sqlReader.GetInt32(sqlReader.GetOrdinal("StoreMethod"));
                        }
                        if (iStoreMethod2 == 0)
                        {
                            // As in the FullPatch branch, StoreMethod 0 joins the row's Filename
                            // with the restore item's extension, so a null Filename here throws
                            // into the catch block.
                            strStoreName2 = sqlReader.GetString(sqlReader.GetOrdinal("Filename")) + "." + fExtension;
                        }
                        else
                        {
                            strStoreName2 = sqlReader.GetString(sqlReader.GetOrdinal("StoreName"));
                        }
                        if (sqlReader.GetValue(sqlReader.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                        {
                            iEncryptMethod2 = 0;
                        }
                        else
                        {
                            iEncryptMethod2 = sqlReader.GetInt32(sqlReader.GetOrdinal("EncryptMethod"));
                        }
                        if (sqlReader.GetValue(sqlReader.GetOrdinal("SubFolder")) == System.DBNull.Value)
                        {
                            strSSubFolder = "";
                        }
                        else
                        {
                            strSSubFolder = sqlReader.GetString(sqlReader.GetOrdinal("SubFolder"));
                        }
                        if ((sqlReader["OrigSize"] == null) || sqlReader["OrigSize"] == System.DBNull.Value)
                        {
                            dbOrigSize2 = 0;
                        }
                        else
                        {
                            dbOrigSize2 = Convert.ToDouble(sqlReader["OrigSize"]);
                        }
                        if ((sqlReader["PrepSize"] == null) || sqlReader["PrepSize"] == System.DBNull.Value)
                        {
                            dbPrepSize2 = 0;
                        }
                        else
                        {
                            dbPrepSize2 = Convert.ToDouble(sqlReader["PrepSize"]);
                        }
                        // Patch is read as Int64 here, while the SQL filters compare it with the
                        // literal 1.
                        if (sqlReader.GetValue(sqlReader.GetOrdinal("Patch")) == System.DBNull.Value)
                        {
                            lPatch = 0;
                        }
                        else
                        {
                            lPatch = sqlReader.GetInt64(sqlReader.GetOrdinal("Patch"));
                        }
                        if (strFilename.Length > 255)
                        {
                            longPath2 = strFilename.Substring(0, 250);
                        }
                        else
                        {
                            longPath2 = strFilename;
                        }
                        // The reader is closed only when a row was read. The Patch lookup below
                        // therefore runs only after this close.
                        sqlReader.Close();
                    }
                    // Only a base row flagged Patch = 1 leads to this lookup, which uses the
                    // restore item's own name.
                    if (lPatch == 1) // A Patch File
                    {
                        // The Patch lookup uses the restore item's own name, cut to 250 characters
                        // when longer than 255, rather than the base row's name.
                        if (cRestCopy.FileName.Length > 255)
                        {
                            longPath2 = cRestCopy.FileName.Substring(0, 250);
                        }
                        else
                        {
                            longPath2 = cRestCopy.FileName;
                        }
                        strCmd = @"SELECT * FROM Patch WHERE [FileName] = N'" + longPath2.Replace("'", "''") + "' AND SetNameID = " + lSetNameID + " AND PatchStatus = 0";
                        cmd.CommandText = strCmd;
                        Manager.WriteLog("Query(9) - " + cmd.CommandText);
                        SqlDataReader sqlReader2 = cmd.ExecuteReader();
                        // When Patch has no rows, bBasePatchExists keeps its initial false.
                        if (sqlReader2.HasRows)
                        {
                            while (sqlReader2.Read())
                            {
                                // CatalogID is read as Int32 here but as Int64 in the other Patch
                                // lookups; the column type decides which one succeeds.
                                if (lLongPathID == sqlReader2.GetInt32(sqlReader2.GetOrdinal("CatalogID")))
                                {
                                    // The path goes into strPatchFile rather than
                                    // strBasePatchPath, so the result's base patch path stays null
                                    // in this branch. With no break, the last matching row decides
                                    // bBasePatchExists.
                                    strPatchFile = GarleVikUI.AppendBS(getPatchRefPath()) + sqlReader2.GetString(sqlReader2.GetOrdinal("BasePatchName"));
                                    bBasePatchExists = File.Exists(strPatchFile);
                                }
                            }

                        }
                        // The reader is closed whether or not any row matched.
                        sqlReader2.Close();
                    }

                }
                #region SECURITY INFO
                // Plug-in names are matched exactly and are case-sensitive.
                if (strPlugIn == "Active Directory")
                {
                    strMachine = Environment.MachineName;
                    if (GarleVikUI.hasActDir(strMachine))
                    {
                    }
                }
                else if (strPlugIn == "SQL Server")
                {
                    // For the SQL Server plug-in, the instance and credentials come from the
                    // item's SetNames row; user and password are stored encrypted and decrypted
                    // here. Null columns become empty strings.
                    cmd.CommandText = @"SELECT * FROM SetNames WHERE ID = " + lSetNameID;
                    // Query(10) looks up the item's own set, lSetNameID. When no row exists, all
                    // three values stay empty.
                    Manager.WriteLog("Query(10) - " + cmd.CommandText);
                    SqlDataReader sqlReader = cmd.ExecuteReader();
                    if (sqlReader.HasRows)
                    {
                        if (sqlReader.Read())
                        {
                            if (sqlReader.GetValue(sqlReader.GetOrdinal("SQLInstance")) == System.DBNull.Value)
                            {
                                dbInstance = "";
                            }
                            else
                            {
                                // The instance name is stored as read, while SQLUser and SQLPass
                                // below are passed through GarleVikUI.DecryptString.
                                dbInstance = sqlReader.GetString(sqlReader.GetOrdinal("SQLInstance"));
                            }

                            if (sqlReader.GetValue(sqlReader.GetOrdinal("SQLUser")) == System.DBNull.Value)
                            {
                                dbUsername = "";
                            }
                            else
                            {
                                dbUsername = GarleVikUI.DecryptString(sqlReader.GetString(sqlReader.GetOrdinal("SQLUser")));
                            }
                            if (sqlReader.GetValue(sqlReader.GetOrdinal("SQLPass")) == System.DBNull.Value)
                            {
                                dbPassword = "";
                            }
                            else
                            {
                                dbPassword = GarleVikUI.DecryptString(sqlReader.GetString(sqlReader.GetOrdinal("SQLPass")));
                            }

                        }
                    }
                    // The reader is closed even when no SetNames row was found, which leaves the
                    // connection free for later callers.
                    sqlReader.Close();

                }
                #endregion


                // fName is passed in two argument positions, and strStoreName is still null here;
                // strStoreLoc holds the item's StoreName.
                cFileRest = new cRestore(lID, fName, fExtension, strCopySubFolder, lSetNameID,
                    dtDatestamp, strAttrib, fName, iStoreMethod, strStoreLoc, iEncryptMethod,
                    strPlugIn, strFFolder, dbOrigSize, dbPrepSize, lPatchType, strStoreName, bHasPatchBaseExists, strBasePatchPath, cRestCopy.LPathID);

                // Items with other plug-ins get the empty strings set at the top of the method.
                cFileRest.SQLInstance = dbInstance;
                cFileRest.SQLUser = dbUsername;
                cFileRest.SQLPass = dbPassword;

                // Base details are attached for a FullPatch or a dependent file; if no base row
                // was found these fields keep their defaults (0, null, empty) rather than failing.
                if ((lPatchType == 2) || (bDependent == true))
                {
                    // strFilename is passed in both name positions. For a base found through
                    // LongPaths it is the full long path, not the 250-character cut.
                    cFileRest.AddBaseInfo(lLongPathID, strFilename, fExtension2, strSSubFolder, (long)iSetNameID, dtDatestamp2, strAttrib2,
                                                strFilename, iStoreMethod2, strStoreName2, iEncryptMethod2, dbOrigSize2, dbPrepSize2, bBasePatchExists);
                }
                else if (lPatchType == 1)
                {
                    // A base item (PatchType 1) gets only the existence flag and no base record
                    // details.
                    cFileRest.bBaseExists = bBasePatchExists;
                }

                if (bDependent == true)
                {
                    // DependentFolder is copied from the input only in the dependent case;
                    // otherwise the result keeps the constructor's value.
                    cFileRest.HasDependentFile = true;
                    cFileRest.DependentFolder = strDependentFolder;
                }

                if (strPlugIn == "Active Directory")
                {
                    strMachine = Environment.MachineName;
                }

                // 1 marks a fully populated result; the catch block sets 2 instead.
                cFileRest.HasFullInformation = 1;



            }
            catch (Exception Ex)
            {
                // Only Ex.Message is logged; the stack trace and the query that was running are
                // not recorded.
                Manager.WriteLog("ERROR in PopulateRestore_SQLDB(cRestore) - " + Ex.Message);

                // On any failure an empty cRestore is returned with HasFullInformation = 2, so
                // callers must check that flag instead of expecting an exception.
                cFileRest = new cRestore();
                cFileRest.HasFullInformation = 2;
            }
            // cFileRest is assigned on both the success path and the catch path, so a cRestore is
            // returned in every case.
            return cFileRest;
        }
        #endregion




        #region Database Functions

        // Checked to see a fieldname is within a datatable passed to it.
        // Must pass the return value check the Columns version
        private string CheckColumnExists(DataTable dTable, string colName)
        {
            // Level 3 is the same level the other helpers use for their call traces; level 0 is
            // used for errors.
            Manager.WriteLog("Calling - CheckColumnExists()...", 3);

            // The result is "Exists" or null, so callers test it for null rather than for a bool.
            string sResult = null;

            int iExist = 0;
            try
            {
                // Rows.Count is never negative, so this test always passes and an empty table is
                // still searched by its columns.
                if (dTable.Rows.Count >= 0)
                {
                    // ColumnName is compared with ==, which is case-sensitive and ordinal. A table
                    // column named "SubFolder" does not match a colName of "subfolder".
                    foreach (DataColumn ocol in dTable.Columns)
                    {
                        if (ocol.ColumnName == colName)
                        {
                            // The loop does not break after a match, and later columns cannot
                            // clear sResult once it is set.
                            sResult = "Exists";
                            iExist = 1;
                        }
                    }
                }

                // Any loop error also returns null, so a null result does not tell "missing" from
                // "failed".
                if (iExist == 0)
                {
                    sResult = null;
                }
            }
            catch (Exception)
            {
                sResult = null;
                Manager.WriteLog("Error in  CheckColumnExists()...", 0);
            }
            // Only the column list of dTable is examined, so rows and their values play no part in
            // the result.
            return sResult;
        }

        // Add new fields to tables in a version upgrade - Will have a default value
        private int AddFieldsWithDefault(string TableName, string FieldName, string MDBType, string SQLType)
        {
            // iResult is what ExecuteNonQuery returns. For an ALTER TABLE on SQL Server that is
            // normally -1, because the statement reports no affected row count.
            int iResult = 0;
            string cAlter = "";
            try
            {
                // The table name is bracketed but FieldName and the type are inserted raw, so the
                // type string can carry a default clause. For example, Patch, PatchStatus and INT
                // DEFAULT 0 give ALTER TABLE [Patch] ADD PatchStatus INT DEFAULT 0.
                cAlter = "ALTER TABLE [" + TableName + "] ADD " + FieldName + " " + SQLType;
                // y holds the Access type form but is never run; the SQLType command is sent to
                // both databases.
                string y = "ALTER TABLE [" + TableName + "] ADD " + FieldName + " " + MDBType;

                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        // A new connection is built from _ConnString instead of using the shared
                        // sqlConn. The finally block disposes it even when Open or the ALTER
                        // throws.
                        OleDbConnection cConn = new OleDbConnection(_ConnString);
                        try
                        {
                            // Returns what ExecuteNonQuery gives for the ALTER; errors are logged
                            // here and leave the result at 0.
                            OleDbCommand cCmd = new OleDbCommand(cAlter, cConn);
                            cConn.Open();
                            iResult = cCmd.ExecuteNonQuery();

                            cConn.Close();
                            cCmd = null;
                        }
                        finally { if (cConn != null)cConn.Dispose(); }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(AddFieldsWithDefault) - " + ex.Message, 0);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        // The SQL Server path follows the same open, execute and dispose steps as
                        // the Access path above.
                        SqlConnection cConn = new SqlConnection(_ConnString);
                        try
                        {
                            SqlCommand cCmd = new SqlCommand(cAlter, cConn);
                            // A CommandTimeout of 0 means no time limit, so schema changes on
                            // large tables are not cut off.
                            cCmd.CommandTimeout = 0;
                            cConn.Open();
                            iResult = cCmd.ExecuteNonQuery();

                            cConn.Close();
                            cCmd = null;
                        }
                        finally { if (cConn != null)cConn.Dispose(); }
                    }
                    catch (Exception ex)
                    {
                        // Inner errors are only logged, so a failed ALTER returns 0 and the outer
                        // catch never sees it.
                        Manager.WriteLog("Excp(AddFieldsWithDefault) - " + ex.Message, 0);
                    }
                }
            }
            catch (Exception ex)
            {
                // The outer catch handles errors outside the inner try blocks. It returns 1 when
                // the exception has a message and 0 when the message is empty.
                Manager.WriteLog("Excp(AddFieldsWithDefault) - " + ex.Message, 0);
                if (ex.Message == "")
                {
                    iResult = 0;
                }
                else
                {
                    iResult = 1;
                }
            }
            return iResult;
        }

        // Update new fields on tables in a version upgrade - Will have a default value
        private int UpdateFieldsWithDefault(string TableName, string FieldName, string Value)
        {
            // The logging call sits outside the try block; an exception from WriteLog would reach
            // the caller.
            Manager.WriteLog("Calling - UpdateFieldsWithDefault()...", 3);

            int iResult = 0;
            string cUpdate = "";
            // The UPDATE has no WHERE clause, so every row of the table gets Value. Quotes are
            // doubled, so it's becomes 'it''s', and a null Value is written as an empty string.
            try
            {
                // Format the Update Query
                cUpdate = "UPDATE [" + TableName + "] " + "SET [" + FieldName + "] = '" + (Value ?? "").Replace("'", "''") + "'";

                // The Access branch opens an OleDb connection from _ConnString and returns the
                // number of rows that ExecuteNonQuery reports.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        OleDbConnection cConn = new OleDbConnection(_ConnString);
                        try
                        {
                            OleDbCommand cCmd = new OleDbCommand(cUpdate, cConn);
                            cConn.Open();
                            iResult = cCmd.ExecuteNonQuery();

                            cConn.Close();
                            cCmd = null;
                        }
                        finally { if (cConn != null)cConn.Dispose(); }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(UpdateFieldsWithDefault) - " + ex.Message, 0);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        SqlConnection cConn = new SqlConnection(_ConnString);
                        try
                        {
                            SqlCommand cCmd = new SqlCommand(cUpdate, cConn);
                            cCmd.CommandTimeout = 0;
                            cConn.Open();
                            // The count of updated rows is returned, for example 0 for an empty
                            // table. Any error is logged and leaves the result at 0.
                            iResult = cCmd.ExecuteNonQuery();

                            cConn.Close();
                            cCmd = null;
                        }
                        finally { if (cConn != null)cConn.Dispose(); }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Excp(UpdateFieldsWithDefault) - " + ex.Message, 0);
                    }
                }
            }
            catch (Exception)
            {
            }
            // Errors outside the inner try blocks are caught silently, so 0 can mean either no
            // rows or a failure.
            return iResult;
        }

        /* ************************************************************ */
        // Process queries - Pass SQL for MSAccess OR MSSQL
        private DataTable get_Data(string sQuery)
        {
            Manager.WriteLog("CALLING - get_Data()...", 3);
            // The DataSet receives the result sets of the query; only its first table is returned.
            DataSet ds = new DataSet();

            try
            {
                Manager.WriteLog("QUERY get_Data() - " + sQuery, 3);
                // Run the query against MSAccess DB - Need to create a new connection
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    try
                    {
                        // The using block disposes the connection even when Fill throws, and the
                        // inner catch then logs the message.
                        using (OleDbConnection cConn = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand cAccessCmd = new OleDbCommand(sQuery, cConn);
                            cConn.Open();
                            OleDbDataAdapter dAdp = new OleDbDataAdapter();
                            dAdp.SelectCommand = cAccessCmd;
                            // Fill loads the first result set into ds.Tables[0]; the connection
                            // was opened above and is closed on the next line.
                            dAdp.Fill(ds);
                            cConn.Close();
                            dAdp = null;
                            cAccessCmd = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in get_Data() - " + ex.Message, 0);
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection cConn = new SqlConnection(_ConnString))
                        {
                            SqlCommand cSQLCmd = new SqlCommand(sQuery, cConn);
                            // A CommandTimeout of 0 lets long reads run with no time limit, the
                            // same setting the schema helpers use.
                            cSQLCmd.CommandTimeout = 0;
                            cConn.Open();
                            SqlDataAdapter dAdp = new SqlDataAdapter();
                            dAdp.SelectCommand = cSQLCmd;
                            // A query that returns rows with no matching data still creates
                            // Tables[0] with its columns, so an empty result is a table with zero
                            // rows.
                            dAdp.Fill(ds);
                            cConn.Close();
                            dAdp = null;
                            cSQLCmd = null;
                        }
                    }
                    catch (Exception ex)
                    {
                        Manager.WriteLog("Error in get_Data() - " + ex.Message, 0);
                    }
                }
            }
            catch (Exception ex)
            {
                Manager.WriteLog("Error in get_Data() - " + ex.Message, 0);
            }
            // When the query fails or DBType is neither 0 nor 1, the DataSet has no tables and
            // this line throws instead of returning an empty table.
                return ds.Tables[0];
            }

            /* ************************************************************ */
            // Process queries - Pass SQL for MSAccess OR MSSQL
            private int set_Data(string sQuery)
            {
                Manager.WriteLog("CALLING - set_Data()...", 3);
                // The count starts at 0, so a failed statement returns 0 unless ExecuteNonQuery
                // had already produced a value.
                int iRowsAffected = 0;

                try
                {
                    Manager.WriteLog("set_Data QUERY - " + sQuery, 3);
                    // Run the query against MSAccess DB - Need to create a new connection
                    if (Manager.DBType == Manager.eDataBaseType.MDB)
                    {
                        try
                        {
                            using (OleDbConnection cConn = new OleDbConnection(_ConnString))
                            {
                                OleDbCommand cAccessCmd = new OleDbCommand(sQuery, cConn);
                                cConn.Open();
                                // For Access, ExecuteNonQuery returns the number of rows changed
                                // by UPDATE, INSERT or DELETE.
                                iRowsAffected = cAccessCmd.ExecuteNonQuery();
                                cConn.Close();
                                cAccessCmd = null;
                            }
                        }
                        catch (Exception ex)
                        {
                            Manager.WriteLog("Error in set_Data() - " + ex.Message, 0);
                        }
                    }
                    else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                    {
                        try
                        {
                            using (SqlConnection cConn = new SqlConnection(_ConnString))
                            {
                                SqlCommand cSQLCmd = new SqlCommand(sQuery, cConn);
                                cSQLCmd.CommandTimeout = 0;
                                cConn.Open();
                                // Each call opens and closes its own SQL Server connection,
                                // independent of the shared sqlConn used by PopulateRestore_SQLDB.
                                iRowsAffected = cSQLCmd.ExecuteNonQuery();
                                cConn.Close();
                                cSQLCmd = null;
                            }
                        }
                        catch (Exception ex)
                        {
                            // Errors are logged at level 0 and not rethrown, so callers see a
                            // count of 0 rather than an exception.
                            Manager.WriteLog("Error in set_Data() - " + ex.Message, 0);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Manager.WriteLog("Error in set_Data() - " + ex.Message, 0);
                }
                // ExecuteNonQuery returns -1 for statements that report no row count; that is
                // changed to 1 so callers see success rather than a negative value.
                if (iRowsAffected == -1)
                {
                    iRowsAffected = 1;
                }
                return iRowsAffected;
            }
        #endregion
        }
}
