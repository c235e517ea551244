/*
 * Builds a restore record for one catalog entry by copying the input's fields, then adding facts
 * read from the catalog database and from the patch folder on disk. The lookups run in a fixed
 * order. First comes the PatchType 1 patch check. Next comes either the PatchType 2 base search
 * or, for any other PatchType, the dependent-folder base search. A PatchType 1 record that also
 * names a dependent folder therefore runs both. The SQL Server plug-in step comes last. Every
 * query goes through one SqlCommand on the form's shared sqlConn, and each reader is closed before
 * the next query runs. The values then go into a new cRestore, and the input object is only read,
 * never changed or returned.
 */
using System;
using System.Data;
using System.IO;
using System.Data.SqlClient;
using Restore.UIControls;

namespace CalbeZo
{
    public partial class calbeZo : System.Windows.Forms.Form
    {
        /// <summary>
        /// Builds a fresh cRestore for one catalog record from the fields of cRestCopy and adds
        /// what a restore needs. For PatchType 1 it checks whether the base patch file exists on
        /// disk. For PatchType 2 or a dependent folder it finds the base copy in FullCatalog. For
        /// the SQL Server plug-in it reads the instance and login of the set. It returns
        /// HasFullInformation = 1 on success, or an empty record with 2 if any step throws.
        /// </summary>
        private Restore.UIControls.cRestore PopulateRestore_forSQLDB_Old(Restore.UIControls.cRestore cRestCopy)
        {
            // Assigned at the end of the try and again in the catch, so the return always has a
            // value.
            cRestore restObj;
            // Log lines from this method, including the error line in the catch, carry the name
            // PopulateRestore_SQLDB, so that is the text to search for in the log.
            Manager.WriteLog("CALLING PopulateRestore_SQLDB(cRestore)...");
            try
            {
                long RecID;
                string FileName = null;
                string ExtName;
                long SetNameID;
                int StoreMethod;
                DateTime DateStamp;
                string Attribs, StoreName;
                int EncryptMethod;
                string SubFolder;
                double OrigSize, PrepSize;
                bool bPathID;
                string PatchBPath = null;
                string PatchName = null;
                long PatchType;
                // Starts false, so if no patch lookup runs or none finds its row, false is what
                // reaches AddBaseInfo or bBaseExists.
                bool bPatchExists = false;
                bool bOrigPatchExists;
                // Reset to 0 before each base row is read; a value above 0 later means that row
                // stored its name in LongPaths instead of Filename.
                long pathID = 0;
                string strFilePath;
                string LookupName;
                bool bDepFile = false;
                string dependFolder;
                string FullPFolder;
                string PlugIn;
                // Stays 0 unless the dependent-folder branch reads a base row with Patch set,
                // which is the only case that triggers that branch's Patch lookup.
                long lPatch = 0;
                string depPatchPath;

                // These base fields are given starting values because they are passed to
                // AddBaseInfo after branches that may never assign them, and C# requires definite
                // assignment.
                long lCatID = 0;
                string baseFileName = null;
                string baseExtName = null;
                long baseSetNameID = 0;
                DateTime baseDateStamp = default(DateTime);
                string baseAttribs = null;
                int baseStoreMethod = 0;
                string baseStoreName = null;
                int baseEncryptMethod = 0;
                string baseSubFolder = null;
                double baseOrigSize = 0;
                double basePrepSize = 0;

                string SQLInst;
                string SQLUserName;
                string SQLPassW;
                // Default to empty strings so that records for any plug-in other than SQL Server
                // still get non-null instance, user and password values.
                SQLInst = "";
                SQLUserName = "";
                SQLPassW = "";

                // One command is reused for every query, and its parameters are cleared before
                // each one so an @FileName or @SubFolder from an earlier query is never carried
                // over. The connection is opened on demand and this method never closes it.
                SqlCommand command = new SqlCommand();
                // sqlConn belongs to the form, so an open state left by other code is reused here,
                // and every query below runs on that same connection.
                command.Connection = sqlConn;

                // All inputs are copied into locals first; the queries below use these locals,
                // except the dependent-folder Patch lookup, which reads cRestCopy.FileName again.
                RecID = cRestCopy.RcdID;
                bPathID = cRestCopy.bPathID;
                FileName = cRestCopy.FileName;
                strFilePath = cRestCopy.File;
                ExtName = cRestCopy.Ext;
                SetNameID = cRestCopy.SNID;
                DateStamp = cRestCopy.DateStamp;
                Attribs = cRestCopy.Attrib;
                StoreMethod = cRestCopy.StoreMethod;
                StoreName = cRestCopy.StoreName;
                EncryptMethod = cRestCopy.EncryptMethod;
                SubFolder = cRestCopy.SubFolder;
                OrigSize = cRestCopy.OrigSize;
                PrepSize = cRestCopy.PrepSize;
                PatchType = cRestCopy.PatchType;
                PlugIn = cRestCopy.PlugIn;
                dependFolder = cRestCopy.DependentFolder;
                FullPFolder = cRestCopy.FullPFolder;
                bOrigPatchExists = cRestCopy.bPatchExists;

                // Used in place of the file name in every FullCatalog filter when bPathID is true.
                long lPathID = cRestCopy.LPathID;

                // reader2 is used only for the LongPaths and Patch queries that follow a PatchType
                // 2 base row, after reader has been closed.
                SqlDataReader reader, reader2;

                // PatchType 1 only looks at the Patch table for this record's own catalog ID; no
                // base catalog entry is read.
                if (PatchType == 1)  //PATCHED FILE...
                {
                    //demand check...
                    if (FileName.Length > 255)
                    {
                        // Names of 251 to 255 characters are kept whole, and longer ones are cut
                        // to their first 250; a 300-character name becomes 250 characters here.
                        LookupName = FileName.Substring(0, 250);
                    }
                    else
                    {
                        LookupName = FileName;
                    }

                    command.Parameters.Clear();
                    command.Parameters.AddWithValue("@FileName", LookupName);
                    // Only the name goes through a parameter; SetNameID is a long and is written
                    // into the text as digits. Rows with any PatchStatus other than 0 are ignored.
                    command.CommandText = "SELECT * FROM Patch WHERE FileName = @FileName AND SetNameID = " + SetNameID + " AND PatchStatus = 0";
                    Manager.WriteLog("QUERY 1 - " + command.CommandText);
                    // This open check comes before every ExecuteReader, so the first query to run
                    // opens the shared connection if it is closed.
                    if (command.Connection.State != ConnectionState.Open)
                        command.Connection.Open();
                    reader = command.ExecuteReader();
                    if (reader.HasRows)
                    {
                        // Rows are read until the one whose CatalogID matches; the loop stops
                        // there, so that row decides bPatchExists.
                        while (reader.Read())
                        {
                            // CatalogID is read as a 32-bit int and widened for the comparison
                            // with the long RecID. For example, with RecID 42 and rows holding
                            // CatalogIDs 17 and 42, the loop stops on the second row.
                            if (RecID == reader.GetInt32(reader.GetOrdinal("CatalogID")))
                            {
                                // The base patch path is the patch reference folder, passed
                                // through AppendBS, joined to the BasePatchName column.
                                PatchBPath = GarleVikUI.AppendBS(getPatchRefPath()) + reader.GetString(reader.GetOrdinal("BasePatchName"));
                                if (File.Exists(PatchBPath))
                                {
                                    bPatchExists = true;
                                }
                                else
                                {
                                    bPatchExists = false;
                                }
                                // Without this break, a later non-matching row would reset the
                                // flag to false.
                                break;
                            }
                            else
                            {
                                // A non-matching row clears the flag, so if no row matches,
                                // bPatchExists ends false.
                                bPatchExists = false;
                            }
                        }
                    }
                    else
                    {
                        bPatchExists = false;
                    }

                    // Must be closed before any later branch reuses the command on the same
                    // connection.
                    reader.Close();
                }
                // PatchType 2 seeks an earlier full catalog entry flagged Patch = 1 to serve as
                // the base copy. ORDER BY DateStamp DESC makes the first row read the newest
                // candidate.
                if (PatchType == 2)
                {

                    //book-ended...  Seek CATALOG for full file i.e.(other original file size less than patch size...)
                    command.Parameters.Clear();
                    // With a FullPFolder the subfolder is matched with LIKE. Without one the
                    // search is limited to catalog IDs below RecID, that is, entries catalogued
                    // before this record.
                    if (FullPFolder != "")
                    {
                        // A null FullPFolder also passes the != "" test, and is sent as an empty
                        // string.
                        command.Parameters.AddWithValue("@SubFolder", FullPFolder ?? "");
                        if (bPathID)
                        {
                            // LIKE is given FullPFolder as it stands, with no wildcard added, so
                            // any % or _ characters already in FullPFolder act as wildcards and
                            // otherwise the match is exact.
                            command.CommandText = "SELECT * FROM FullCatalog WHERE LongPathID = " + lPathID + " AND SetNameID = " + SetNameID + " AND SubFolder LIKE @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            command.Parameters.AddWithValue("@FileName", FileName);
                            // The full FileName is matched here, not the 250-character LookupName
                            // used against the Patch table.
                            command.CommandText = "SELECT * FROM FullCatalog WHERE Filename = @FileName AND SetNameID = " + SetNameID + " AND SubFolder LIKE @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }
                    else
                    {
                        if (bPathID)
                        {
                            // Example: with RecID 100, only FullCatalog rows with IDs 1 to 99 can
                            // be chosen as the base.
                            command.CommandText = "SELECT * FROM FullCatalog WHERE LongPathID = " + lPathID + " AND SetNameID = " + SetNameID + " AND ID < " + RecID + " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            command.Parameters.AddWithValue("@FileName", FileName);
                            command.CommandText = "SELECT * FROM FullCatalog WHERE Filename = @FileName AND SetNameID = " + SetNameID + " AND ID < " + RecID + " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }

                    Manager.WriteLog("QUERY 2 - " + command.CommandText);
                    if (command.Connection.State != ConnectionState.Open)
                        command.Connection.Open();
                    reader = command.ExecuteReader();
                    // If nothing matched, the query is rebuilt with an exact subfolder match on
                    // FirstSlash(FullPFolder).
                    if (!reader.HasRows)
                    {
                        // The parameters are cleared because the fallback adds its own @SubFolder
                        // and @FileName values.
                        command.Parameters.Clear();
                        if (FullPFolder != "")
                        {
                            // Whatever FirstSlash returns for FullPFolder is matched with = rather
                            // than LIKE.
                            LookupName = FirstSlash(FullPFolder);
                            command.Parameters.AddWithValue("@SubFolder", LookupName);
                            if (bPathID)
                            {
                                command.CommandText = "SELECT * FROM FullCatalog WHERE LongPathID = " + lPathID + " AND SetNameID = " + SetNameID + " AND SubFolder = @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                command.Parameters.AddWithValue("@FileName", FileName);
                                command.CommandText = "SELECT * FROM FullCatalog WHERE Filename = @FileName AND SetNameID = " + SetNameID + " AND SubFolder = @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                        }
                        else
                        {
                            // With no FullPFolder, the fallback repeats the first query's filters
                            // unchanged, so it returns the same rows.
                            if (bPathID)
                            {
                                command.CommandText = "SELECT * FROM FullCatalog WHERE LongPathID = " + lPathID + " AND SetNameID = " + SetNameID + " AND ID < " + RecID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                command.Parameters.AddWithValue("@FileName", FileName);
                                command.CommandText = "SELECT * FROM FullCatalog WHERE Filename = @FileName AND SetNameID = " + SetNameID + " AND ID < " + RecID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                        }
                        // The first reader must be closed before the command runs again, because
                        // without multiple active result sets a connection allows only one open
                        // reader.
                        reader.Close();

                        Manager.WriteLog("QUERY 3 - " + command.CommandText);
                        if (command.Connection.State != ConnectionState.Open)
                            command.Connection.Open();
                        reader = command.ExecuteReader();
                    }

                    // Only the first row, the newest by DateStamp, is taken as the base.
                    if (reader.HasRows)
                    {
                        // Any further rows, being older by DateStamp, are ignored.
                        if (reader.Read())
                        {
                            pathID = 0;

                            // The ID is read with GetInt32 into the long lCatID, and it later
                            // selects the base's row in the Patch table.
                            lCatID = reader.GetInt32(reader.GetOrdinal("ID"));
                            // A NULL Filename means the name is kept in LongPaths under
                            // LongpathID. It is resolved below once this reader is closed.
                            if (reader.GetValue(reader.GetOrdinal("Filename")) == System.DBNull.Value)
                            {
                                pathID = reader.GetInt32(reader.GetOrdinal("LongpathID"));
                            }
                            else
                            {
                                baseFileName = reader.GetString(reader.GetOrdinal("Filename"));
                            }

                            // Extension, SetNameID, DateStamp and Attributes have no NULL check,
                            // so a NULL in any of them throws and sends the method to the catch.
                            baseExtName = reader.GetString(reader.GetOrdinal("Extension"));
                            baseSetNameID = reader.GetInt32(reader.GetOrdinal("SetNameID"));
                            baseDateStamp = reader.GetDateTime(reader.GetOrdinal("DateStamp"));
                            // The Attributes column is passed through GarleVikUI.DecryptString
                            // before it is stored; the record's own Attribs from cRestCopy is used
                            // as given.
                            baseAttribs = GarleVikUI.DecryptString(reader.GetString(reader.GetOrdinal("Attributes")));
                            if (reader.GetValue(reader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                            {
                                baseStoreMethod = 0;
                            }
                            else
                            {
                                baseStoreMethod = reader.GetInt32(reader.GetOrdinal("StoreMethod"));
                            }
                            // StoreMethod 0, including a NULL column, means the stored copy is
                            // named after the catalog Filename plus the ExtName of the record
                            // being restored, not the base row's Extension. Any other method uses
                            // the StoreName column.
                            if (baseStoreMethod == 0)
                            {
                                // Example: Filename "report" with ExtName "docx" gives
                                // "report.docx". If Filename is NULL, as with a long-path row,
                                // GetString throws here and the catch handles it.
                                baseStoreName = reader.GetString(reader.GetOrdinal("Filename")) + "." + ExtName;
                            }
                            else
                            {
                                baseStoreName = reader.GetString(reader.GetOrdinal("StoreName"));
                            }

                            if (reader.GetValue(reader.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                            {
                                baseEncryptMethod = 0;
                            }
                            else
                            {
                                baseEncryptMethod = reader.GetInt32(reader.GetOrdinal("EncryptMethod"));
                            }

                            if (reader.GetValue(reader.GetOrdinal("SubFolder")) == System.DBNull.Value)
                            {
                                baseSubFolder = "";
                            }
                            else
                            {
                                baseSubFolder = reader.GetString(reader.GetOrdinal("SubFolder"));
                            }

                            // Sizes are converted to double whatever numeric type the column
                            // holds, and NULL becomes 0.
                            if (reader["OrigSize"] == null || reader["OrigSize"] == System.DBNull.Value)
                            {
                                baseOrigSize = 0;
                            }
                            else
                            {
                                baseOrigSize = Convert.ToDouble(reader["OrigSize"]);
                            }

                            if (reader["PrepSize"] == null || reader["PrepSize"] == System.DBNull.Value)
                            {
                                basePrepSize = 0;
                            }
                            else
                            {
                                basePrepSize = Convert.ToDouble(reader["PrepSize"]);
                            }

                            //demand check...
                            if (baseFileName != null && baseFileName.Length > 255)
                            {
                                // baseFileName is still null when the base row kept its name in
                                // LongPaths, so LookupName is null until the LongPaths query below
                                // replaces it.
                                LookupName = baseFileName.Substring(0, 250);
                            }
                            else
                            {
                                LookupName = baseFileName;
                            }
                            // Closed here because the LongPaths and Patch queries below need the
                            // connection free.
                            reader.Close();

                            // pathID is above 0 only when the base row had a NULL Filename. The
                            // long path then replaces baseFileName.
                            if (pathID > 0)
                            {
                                command.Parameters.Clear();
                                // pathID is an integer, written into the query text as digits.
                                command.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + pathID;
                                Manager.WriteLog("QUERY 4 - " + command.CommandText);
                                if (command.Connection.State != ConnectionState.Open)
                                    command.Connection.Open();
                                reader2 = command.ExecuteReader();

                                // If LongPaths has no row for pathID, baseFileName and LookupName
                                // stay null.
                                if (reader2.Read())
                                {
                                    baseFileName = reader2.GetString(reader2.GetOrdinal("LongPath"));
                                    // The same 255/250 truncation is applied to the long path
                                    // before it is used in the Patch lookup.
                                    LookupName = baseFileName.Length > 255 ? baseFileName.Substring(0, 250) : baseFileName;
                                }

                                reader2.Close();
                            }

                            // This Patch lookup is keyed by the base entry's catalog ID, lCatID,
                            // not by RecID. As above, the matching row decides bPatchExists.
                            command.Parameters.Clear();
                            command.Parameters.AddWithValue("@FileName", LookupName);
                            // SetNameID is the record's own, which equals baseSetNameID because
                            // every FullCatalog query above filters on that same SetNameID.
                            command.CommandText = "SELECT * FROM Patch WHERE FileName = @FileName AND SetNameID = " + SetNameID + " AND PatchStatus = 0";
                            Manager.WriteLog("QUERY 5 - " + command.CommandText);
                            if (command.Connection.State != ConnectionState.Open)
                                command.Connection.Open();
                            reader2 = command.ExecuteReader();
                            if (reader2.HasRows)
                            {
                                while (reader2.Read())
                                {
                                    // Only a Patch row whose CatalogID equals the base row's ID
                                    // counts; a row for the same name under another catalog entry
                                    // is skipped.
                                    if (lCatID == reader2.GetInt32(reader2.GetOrdinal("CatalogID")))
                                    {
                                        PatchBPath = GarleVikUI.AppendBS(getPatchRefPath()) + reader2.GetString(reader2.GetOrdinal("BasePatchName"));
                                        if (File.Exists(PatchBPath))
                                        {
                                            bPatchExists = true;
                                        }
                                        else
                                        {
                                            bPatchExists = false;
                                        }
                                        break;
                                    }
                                    else
                                    {
                                        bPatchExists = false;
                                    }
                                }
                            }
                            else
                            {
                                bPatchExists = false;
                            }

                            reader2.Close();
                        }
                        else
                        {
                            // HasRows was true but Read returned false; the reader is closed so
                            // the command stays usable, and the base fields keep their starting
                            // values.
                            reader.Close();
                        }

                    }
                    else
                    {
                        // When no base row is found at all, lCatID stays 0 and the patch check
                        // falls back to the record's own file name.
                        reader.Close();

                        //demand check...
                        if (FileName.Length > 255)
                        {
                            LookupName = FileName.Substring(0, 250);
                        }
                        else
                        {
                            LookupName = FileName;
                        }

                        command.Parameters.Clear();
                        command.Parameters.AddWithValue("@FileName", LookupName);
                        // This query has the same text as the PatchType 1 lookup, but no CatalogID
                        // is compared below.
                        command.CommandText = "SELECT * FROM Patch WHERE FileName = @FileName AND SetNameID = " + SetNameID + " AND PatchStatus = 0";
                        Manager.WriteLog("QUERY 6 - " + command.CommandText);
                        if (command.Connection.State != ConnectionState.Open)
                            command.Connection.Open();
                        reader = command.ExecuteReader();
                        if (reader.HasRows)
                        {
                            // Only the first Patch row is used, whatever catalog entry it belongs
                            // to.
                            if (reader.Read())
                            {
                                PatchBPath = GarleVikUI.AppendBS(getPatchRefPath()) + reader.GetString(reader.GetOrdinal("BasePatchName"));
                                if (File.Exists(PatchBPath))
                                {
                                    bPatchExists = true;
                                }
                                else
                                {
                                    bPatchExists = false;
                                }
                            }
                            else
                            {
                                bPatchExists = false;
                            }
                        }
                        else
                        {
                            bPatchExists = false;
                        }
                        // After this, the PatchType 2 path continues straight to the plug-in
                        // checks; the dependent-folder branch is an else and is skipped.
                        reader.Close();
                    }
                }
                else if (dependFolder != "" && dependFolder != null && dependFolder != "Full")
                {
                    // Set before the query, so even when no base row is found, AddBaseInfo still
                    // runs with starting values and HasDependentFile is set.
                    bDepFile = true;
                    command.Parameters.Clear();
                    // dependFolder goes into a LIKE match, so any % or _ characters in it act as
                    // wildcards.
                    command.Parameters.AddWithValue("@SubFolder", dependFolder);
                    if (bPathID)
                    {
                        // Unlike PatchType 2 there is no Patch = 1 filter, so any catalog entry in
                        // the dependent folder qualifies, newest first.
                        command.CommandText = "SELECT * FROM FullCatalog WHERE LongPathID = " + lPathID + " AND SetNameID = " + SetNameID + " AND SubFolder LIKE @SubFolder ORDER BY DateStamp DESC";
                    }
                    else
                    {
                        command.Parameters.AddWithValue("@FileName", FileName);
                        command.CommandText = "SELECT * FROM FullCatalog WHERE Filename = @FileName AND SetNameID = " + SetNameID + " AND SubFolder LIKE @SubFolder ORDER BY DateStamp DESC";
                    }
                    Manager.WriteLog("QUERY 7 - " + command.CommandText);
                    if (command.Connection.State != ConnectionState.Open)
                        command.Connection.Open();
                    reader = command.ExecuteReader();
                    // The fallback runs only when the LIKE search returned nothing.
                    if (!reader.HasRows)
                    {
                        // The fallback exact match is built from FullPFolder, not from
                        // dependFolder.
                        LookupName = FirstSlash(FullPFolder);
                        // If FullPFolder is null or empty here, FirstSlash still receives that
                        // value.
                        command.Parameters.Clear();
                        command.Parameters.AddWithValue("@SubFolder", LookupName);
                        if (bPathID)
                        {
                            command.CommandText = "SELECT * FROM FullCatalog WHERE LongPathID = " + lPathID + " AND SetNameID = " + SetNameID + " AND SubFolder = @SubFolder ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            command.Parameters.AddWithValue("@FileName", FileName);
                            command.CommandText = "SELECT * FROM FullCatalog WHERE Filename = @FileName AND SetNameID = " + SetNameID + " AND SubFolder = @SubFolder ORDER BY DateStamp DESC";
                        }

                        // Closed before the command runs again, for the same one-reader rule.
                        reader.Close();
                        Manager.WriteLog("QUERY 8 - " + command.CommandText);
                        if (command.Connection.State != ConnectionState.Open)
                            command.Connection.Open();
                        reader = command.ExecuteReader();
                    }

                    // There is no HasRows test here, because Read simply returns false on an empty
                    // result.
                    if (reader.Read())
                    {
                        pathID = 0;

                        lCatID = reader.GetInt32(reader.GetOrdinal("ID"));
                        if (reader.GetValue(reader.GetOrdinal("Filename")) == System.DBNull.Value)
                        {
                            pathID = reader.GetInt32(reader.GetOrdinal("LongpathID"));
                        }
                        else
                        {
                            // Unlike the PatchType 2 branch, this branch never queries LongPaths,
                            // so a row with a NULL Filename leaves baseFileName null.
                            baseFileName = reader.GetString(reader.GetOrdinal("Filename"));
                        }

                        baseExtName = reader.GetString(reader.GetOrdinal("Extension"));
                        baseSetNameID = reader.GetInt32(reader.GetOrdinal("SetNameID"));
                        baseDateStamp = reader.GetDateTime(reader.GetOrdinal("DateStamp"));
                        baseAttribs = GarleVikUI.DecryptString(reader.GetString(reader.GetOrdinal("Attributes")));
                        if (reader.GetValue(reader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                        {
                            baseStoreMethod = 0;
                        }
                        else
                        {
                            baseStoreMethod = reader.GetInt32(reader.GetOrdinal("StoreMethod"));
                        }
                        if (baseStoreMethod == 0)
                        {
                            // The same naming rule as in the PatchType 2 branch applies:
                            // StoreMethod 0 joins the row's Filename with the record's ExtName,
                            // and a NULL Filename throws here.
                            baseStoreName = reader.GetString(reader.GetOrdinal("Filename")) + "." + ExtName;
                        }
                        else
                        {
                            baseStoreName = reader.GetString(reader.GetOrdinal("StoreName"));
                        }

                        if (reader.GetValue(reader.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                        {
                            baseEncryptMethod = 0;
                        }
                        else
                        {
                            baseEncryptMethod = reader.GetInt32(reader.GetOrdinal("EncryptMethod"));
                        }

                        if (reader.GetValue(reader.GetOrdinal("SubFolder")) == System.DBNull.Value)
                        {
                            baseSubFolder = "";
                        }
                        else
                        {
                            baseSubFolder = reader.GetString(reader.GetOrdinal("SubFolder"));
                        }

                        if (reader["OrigSize"] == null || reader["OrigSize"] == System.DBNull.Value)
                        {
                            baseOrigSize = 0;
                        }
                        else
                        {
                            baseOrigSize = Convert.ToDouble(reader["OrigSize"]);
                        }

                        if (reader["PrepSize"] == null || reader["PrepSize"] == System.DBNull.Value)
                        {
                            basePrepSize = 0;
                        }
                        else
                        {
                            basePrepSize = Convert.ToDouble(reader["PrepSize"]);
                        }

                        // The Patch flag of the dependent base decides below whether its patch
                        // record is looked up. NULL counts as 0.
                        if (reader.GetValue(reader.GetOrdinal("Patch")) == System.DBNull.Value)
                        {
                            lPatch = 0;
                        }
                        else
                        {
                            lPatch = reader.GetInt32(reader.GetOrdinal("Patch"));
                        }

                        //demand check...
                        if (baseFileName.Length > 255)
                        {
                            // When baseFileName is null, reading its Length throws and the catch
                            // returns the failed record.
                            LookupName = baseFileName.Substring(0, 250);
                        }
                        else
                        {
                            LookupName = baseFileName;
                        }
                        // Closed before the optional Patch query runs on the same connection.
                        reader.Close();

                        //patch check...
                        if (lPatch == 1)
                        {
                            //demand check...
                            if (cRestCopy.FileName.Length > 255)
                            {
                                LookupName = cRestCopy.FileName.Substring(0, 250);
                            }
                            else
                            {
                                LookupName = cRestCopy.FileName;
                            }

                            command.Parameters.Clear();
                            command.Parameters.AddWithValue("@FileName", LookupName);
                            command.CommandText = "SELECT * FROM Patch WHERE FileName = @FileName AND SetNameID = " + SetNameID + " AND PatchStatus = 0";
                            Manager.WriteLog("QUERY 9 - " + command.CommandText);
                            if (command.Connection.State != ConnectionState.Open)
                                command.Connection.Open();
                            reader = command.ExecuteReader();
                            if (reader.HasRows)
                            {
                                // There is no break, so every row is checked; if several rows
                                // match lCatID, the last one decides bPatchExists.
                                while (reader.Read())
                                {
                                    if (lCatID == reader.GetInt32(reader.GetOrdinal("CatalogID")))
                                    {
                                        depPatchPath = GarleVikUI.AppendBS(getPatchRefPath()) + reader.GetString(reader.GetOrdinal("BasePatchName"));
                                        // If no row matches, bPatchExists keeps its earlier value,
                                        // which is false unless the PatchType 1 lookup already set
                                        // it.
                                        bPatchExists = File.Exists(depPatchPath);
                                    }
                                }
                            }

                            // Runs whether or not the Patch query returned rows, which frees the
                            // connection for the SetNames query.
                            reader.Close();
                        }
                    }
                    else
                    {
                        reader.Close();
                    }
                }
                if (PlugIn == "Active Directory")
                {
                    // Environment.MachineName is the local computer's name, and it is the only
                    // input passed to GarleVikUI.hasActDir; nothing from this step is stored on
                    // the result.
                    string machName = Environment.MachineName;

                    GarleVikUI.hasActDir(machName);
                }
                else if (PlugIn == "SQL Server")
                {
                    command.Parameters.Clear();
                    // The SetNames row is chosen by the record's SetNameID, and the instance and
                    // login come from that set, not from the file record.
                    command.CommandText = "SELECT * FROM SetNames WHERE ID = " + SetNameID;
                    Manager.WriteLog("QUERY 10 - " + command.CommandText);
                    if (command.Connection.State != ConnectionState.Open)
                        command.Connection.Open();
                    reader = command.ExecuteReader();
                    if (reader.HasRows)
                    {
                        // Only one row is read, because ID selects a single set.
                        if (reader.Read())
                        {
                            if (reader.GetValue(reader.GetOrdinal("SQLInstance")) == DBNull.Value)
                            {
                                SQLInst = "";
                            }
                            else
                            {
                                // The instance name is stored as read, while the user and password
                                // below are both passed through GarleVikUI.DecryptString.
                                SQLInst = reader.GetString(reader.GetOrdinal("SQLInstance"));
                            }

                            if (reader.GetValue(reader.GetOrdinal("SQLUser")) == DBNull.Value)
                            {
                                SQLUserName = "";
                            }
                            else
                            {
                                SQLUserName = GarleVikUI.DecryptString(reader.GetString(reader.GetOrdinal("SQLUser")));
                            }

                            if (reader.GetValue(reader.GetOrdinal("SQLPass")) == DBNull.Value)
                            {
                                SQLPassW = "";
                            }
                            else
                            {
                                SQLPassW = GarleVikUI.DecryptString(reader.GetString(reader.GetOrdinal("SQLPass")));
                            }
                        }
                    }
                    // Closed even when the set has no row, in which case the three values stay
                    // empty.
                    reader.Close();
                }
                // The bPatchExists flag passed here is the one that came in on cRestCopy. The
                // result worked out for PatchType 1 is set separately below as bBaseExists.
                restObj = new cRestore(RecID, FileName, ExtName, SubFolder, SetNameID, DateStamp, Attribs, FileName, StoreMethod, StoreName, EncryptMethod, PlugIn, strFilePath, OrigSize, PrepSize, PatchType, PatchName, bOrigPatchExists, PatchBPath, lPathID);
                // For any plug-in other than SQL Server these are the empty strings set at the
                // start.
                restObj.SQLInstance = SQLInst;
                restObj.SQLUser = SQLUserName;
                restObj.SQLPass = SQLPassW;

                // If no base row was found, the base fields keep their starting values: lCatID 0,
                // null names, zero sizes and default(DateTime).
                if (PatchType == 2 || bDepFile)
                {
                    // lCatID, the base names and the sizes are 0, null or default here when no
                    // base row was read. bPatchExists is the value worked out by the lookups
                    // above, not the input's flag.
                    restObj.AddBaseInfo(lCatID, baseFileName, baseExtName, baseSubFolder, baseSetNameID, baseDateStamp, baseAttribs, baseFileName, baseStoreMethod, baseStoreName, baseEncryptMethod, baseOrigSize, basePrepSize, bPatchExists);
                }
                else if (PatchType == 1)
                {
                    // This branch is reached only when the record has PatchType 1 and no dependent
                    // folder.
                    restObj.bBaseExists = bPatchExists;
                }
                if (bDepFile)
                {
                    restObj.HasDependentFile = true;
                    // Stores the folder name that selected the base row, so a caller can tell it
                    // apart from FullPFolder.
                    restObj.DependentFolder = dependFolder;
                }
                // 1 marks the record complete. The catch marks a failed record with 2.
                restObj.HasFullInformation = 1;
            }
            catch (Exception e)
            {
                // Any exception lands here: a missing column, a null base name, or a failed open
                // or query. All input fields are dropped and a blank cRestore is returned.
                Manager.WriteLog("Error in PopulateRestore_SQLDB() - " + e.Message);
                // The catch builds the empty record with the parameterless constructor, so the
                // caller gets back none of the input's fields.
                restObj = new cRestore();
                restObj.HasFullInformation = 2;
            }

            // Never null: both the success path and the catch assign restObj before this return.
            return restObj;

        }
    }
}
