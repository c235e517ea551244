/*
 * Builds a complete restore record for one catalog entry from a partly filled cRestore by running
 * lookups against the form's OLE DB connection. For patch type 1 it finds the entry's row in Patch
 * and checks whether that row's base patch file exists on disk. For patch type 2, and for entries
 * with a dependent folder, it first picks the newest matching FullCatalog row as the base, copies
 * that row's attributes, and then checks the base's patch file. A single OleDbCommand serves every
 * query: its CommandText is replaced each time, the connection is opened only when it is not
 * already open, and the code closes a reader before executing the next query. On success the
 * result has HasFullInformation 1; any exception reaching the outer handler yields an empty
 * cRestore with HasFullInformation 2.
 */
using System;
using System.Data.OleDb;
using System.Windows.Forms;
using Restore.UIControls;
namespace CalbeZo
{
    public partial class calbeZo : Form
    {
        /// <summary>
        /// cRestCopy is only read, never modified; the method returns a new cRestore. A null
        /// cRestCopy fails at the first field read inside the try, so it also ends in the
        /// HasFullInformation 2 result.
        /// </summary>
        private cRestore PopulateRestore(cRestore cRestCopy)
        {
            Restore.UIControls.Manager.WriteLog("CALLING PopulateRestore(cRestore)...");
            // The sql* locals hold the entry being restored, copied from cRestCopy. The base*
            // locals hold the base FullCatalog row found for patch type 2 or dependent entries and
            // keep their defaults otherwise.
            long sqlCatalogID;
            string sqlPath = null;
            string sqlExt;
            long sqlSetNameID;
            DateTime sqlDateStamp;
            string sqlAttributes;
            int sqlStoreMethod;
            string sqlStoreName;
            int sqlEncryptMethod;
            string sqlSubFolder;
            double sqlOrigSize;
            double sqlPrepSize;
            long sqlPatchType;
            string sqlPlugIn;
            // sqlLastSetName is never assigned after this, so the constructor below always
            // receives null for it.
            string sqlLastSetName = null;
            string basePath = null;
            string baseExt = null;
            long baseCatalogID = 0;
            long baseSetNameID = 0;
            DateTime baseDateStamp = default(DateTime);
            string baseAttributes = null;
            int baseStoreMethod = 0;
            string baseStoreName = null;
            int baseEncryptMethod = 0;
            string baseSubFolder = null;
            double baseOrigSize = 0;
            double basePrepSize = 0;
            // Holds the full path of the last base patch file looked up. It stays null when no
            // Patch row is read, and is passed to the cRestore constructor whether or not that
            // file exists.
            string sqlBasePatchName = null;
            string sqlDependentFolder = null;
            string sqlFile = null;
            string parentBasePatchName;
            string patchLookupName;
            string machineName;
            cRestore cRestore;
            // Becomes true only when a Patch row accepted by one of the lookups points to a file
            // that File.Exists finds.
            bool baseExists = false;
            bool bPatchExists = false;
            bool bHasLongPath = false;
            long sqlLPathID = 0;
            // Set only in the dependent-folder branch. It later forces AddBaseInfo and the
            // dependent-file fields on the result, even for patch type 1.
            bool bDependent = false;
            string exactSubFolder;
            // Copied from the base row's Patch column in the dependent branch. Only the value 1
            // triggers the QUERY 9 patch lookup.
            long parentPatch = 0;
            string sqlFullPFolder = null;
            long baseLPathID = 0;
            // The SQL credentials start as empty strings, so the result gets non-null values even
            // when the plug-in is not SQL Server.
            string SQLInstance = "";
            string SQLUser = "";
            string SQLPass = "";
            // This one command is reused for every query below. Each ExecuteReader call replaces
            // the previous CommandText, so a reader must be finished with before the next query is
            // built.
            OleDbCommand cmd = new OleDbCommand();
            OleDbDataReader oleReader = null;
            OleDbDataReader oleReader2 = null;
            try
            {
                // oleDB is a member of the form; this method does not create, dispose or close it.
                cmd.Connection = oleDB;
                sqlCatalogID = cRestCopy.RcdID;
                bHasLongPath = cRestCopy.bPathID;
                sqlPath = cRestCopy.FileName;
                sqlFile = cRestCopy.File;
                sqlExt = cRestCopy.Ext;
                sqlSetNameID = cRestCopy.SNID;
                sqlDateStamp = cRestCopy.DateStamp;
                sqlAttributes = cRestCopy.Attrib;
                sqlStoreMethod = cRestCopy.StoreMethod;
                sqlStoreName = cRestCopy.StoreName;
                sqlEncryptMethod = cRestCopy.EncryptMethod;
                sqlSubFolder = cRestCopy.SubFolder;
                sqlOrigSize = cRestCopy.OrigSize;
                sqlPrepSize = cRestCopy.PrepSize;
                sqlPatchType = cRestCopy.PatchType;
                sqlPlugIn = cRestCopy.PlugIn;
                sqlDependentFolder = cRestCopy.DependentFolder;
                sqlFullPFolder = cRestCopy.FullPFolder;
                bPatchExists = cRestCopy.bPatchExists;
                sqlLPathID = cRestCopy.LPathID;
                // These log lines record the inputs that choose which query branch runs, so a
                // failed lookup can be traced back to them.
                Restore.UIControls.Manager.WriteLog("PatchType - " + sqlPatchType.ToString());
                Restore.UIControls.Manager.WriteLog("FileName - " + cRestCopy.FileName);
                Restore.UIControls.Manager.WriteLog("File - " + cRestCopy.File);
                Restore.UIControls.Manager.WriteLog("LPathID - " + cRestCopy.LPathID);
                // Patch type 1 needs no base catalog row. It only checks whether the base patch
                // file recorded in Patch for this exact catalog entry is present.
                if (sqlPatchType == 1)
                {
                    try
                    {
                        // Paths longer than 255 characters are not matched against Patch.FileName
                        // directly. For example, a 300-character path takes the LongPaths256 join,
                        // while a 200-character path uses the simple FileName query.
                        if (sqlPath.Length > 255)
                        {
                            // The join rebuilds the full path as SourceFolder + '\' + SourceFile
                            // and compares it with sqlPath. Top 1 limits the result to one row, so
                            // the CatalogID loop below sees at most one candidate.
                            cmd.CommandText = "SELECT Top 1 P.* FROM ((Patch P " + " LEFT JOIN [Catalog] C ON C.SetNameID = P.SetNameID AND P.FileName = C.FileName) " + " LEFT JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.LPathID = C.LPathID) " + " WHERE (L.SourceFolder + '\\' + L.SourceFile) = '" + sqlPath.Replace("'", "''") + "' AND L.SetNameID = " + sqlSetNameID + " AND P.PatchStatus = 0";
                        }
                        else
                        {
                            // Single quotes are doubled so the path fits inside the SQL string
                            // literal, e.g. it's.txt becomes it''s.txt. Only rows with PatchStatus
                            // 0 are considered.
                            cmd.CommandText = "SELECT * FROM Patch WHERE FileName = '" + sqlPath.Replace("'", "''") + "' AND SetNameID = " + sqlSetNameID + " AND PatchStatus = 0";
                        }
                        Restore.UIControls.Manager.WriteLog("QUERY 1 - " + cmd.CommandText);
                        // The connection is opened on demand and left open, so later queries in
                        // this call reuse it.
                        if (cmd.Connection.State != System.Data.ConnectionState.Open)
                        {
                            cmd.Connection.Open();
                        }

                        oleReader = cmd.ExecuteReader();
                        Restore.UIControls.Manager.WriteLog("oleReader1.HasRows - " + oleReader.HasRows.ToString());

                        if (oleReader.HasRows)
                        {
                            // Rows are read until the one whose CatalogID matches; the loop stops
                            // there, so that row decides baseExists.
                            while (oleReader.Read())
                            {
                                Restore.UIControls.Manager.WriteLog("step 1");
                                // The ID read from the row is converted to int and compared with
                                // the long catalog ID. For example, a cRestCopy.RcdID of 42
                                // accepts only the Patch row whose CatalogID is 42.
                                if (sqlCatalogID == System.Convert.ToInt32(oleReader["CatalogID"]))
                                {
                                    Restore.UIControls.Manager.WriteLog("step 2");
                                    // The base patch path is the patch reference folder from
                                    // getPatchRefPath, passed through GarleVikUI.AppendBS,
                                    // followed by the row's BasePatchName.
                                    sqlBasePatchName = GarleVikUI.AppendBS(getPatchRefPath()) + oleReader.GetString(oleReader.GetOrdinal("BasePatchName"));
                                    Restore.UIControls.Manager.WriteLog("step 3 - " + sqlBasePatchName);
                                    if (System.IO.File.Exists(sqlBasePatchName))
                                    {
                                        baseExists = true;
                                    }
                                    else
                                    {
                                        baseExists = false;
                                    }
                                    break;
                                }
                                else
                                {
                                    // A non-matching row resets the flag. So if the loop runs out
                                    // without a match, baseExists ends false.
                                    baseExists = false;
                                }
                            }
                        }
                        else
                        {
                            baseExists = false;
                        }

                        Restore.UIControls.Manager.WriteLog("BaseExists - " + baseExists.ToString());
                        oleReader.Close();
                    }
                    catch (Exception ex)
                    {
                        // Errors in the patch type 1 lookup are only logged. Execution continues
                        // with whatever baseExists held, and the result is still built normally.
                        oleReader.Close();
                        Restore.UIControls.Manager.WriteLog("Excp - " + ex.Message);
                    }
                }

                // Patch type 2 needs a base full copy. The queries below search FullCatalog for an
                // earlier or same-folder row of the same file that is marked Patch = 1.
                if (sqlPatchType == 2)
                {
                    Restore.UIControls.Manager.WriteLog("FullPFolder - " + sqlFullPFolder.ToString());
                    try
                    {
                        // Four query shapes come from two choices. A non-empty FullPFolder
                        // restricts SubFolder with LIKE, otherwise only catalog IDs below this
                        // entry's are allowed. A positive LPathID matches Filename against
                        // cRestCopy.File instead of the full path in sqlPath.
                        if (sqlFullPFolder != "")
                        {
                            if (sqlLPathID > 0)
                            {
                                // ORDER BY DateStamp DESC puts the newest candidate first; only
                                // that first row is read later.
                                cmd.CommandText = "SELECT * FROM FullCatalog " + " WHERE [Filename] = '" + cRestCopy.File.Replace("'", "''") + "'" + " AND SetNameID = " + sqlSetNameID + " AND SubFolder LIKE '" + sqlFullPFolder.Replace("'", "''") + "'" + " AND Patch = 1" + " ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                cmd.CommandText = "SELECT * FROM FullCatalog " + " WHERE [Filename] = '" + sqlPath.Replace("'", "''") + "'" + " AND SetNameID = " + sqlSetNameID + " AND SubFolder LIKE '" + sqlFullPFolder.Replace("'", "''") + "'" + " AND Patch = 1" + " ORDER BY DateStamp DESC";
                            }
                        }
                        else if (sqlLPathID > 0)
                        {
                            // The ID bound keeps only rows recorded before this entry. For
                            // example, with catalog ID 500, only FullCatalog rows with IDs up to
                            // 499 qualify.
                            cmd.CommandText = "SELECT * FROM FullCatalog " + " WHERE [Filename] = '" + cRestCopy.File.Replace("'", "''") + "'" + " AND SetNameID = " + sqlSetNameID + " AND ID < " + sqlCatalogID + " AND Patch = 1" + " ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            cmd.CommandText = "SELECT * FROM FullCatalog " + " WHERE [Filename] = '" + sqlPath.Replace("'", "''") + "'" + " AND SetNameID = " + sqlSetNameID + " AND ID < " + sqlCatalogID + " AND Patch = 1" + " ORDER BY DateStamp DESC";
                        }

                        Restore.UIControls.Manager.WriteLog("QUERY 2 - " + cmd.CommandText);
                        if (cmd.Connection.State != System.Data.ConnectionState.Open)
                        {
                            cmd.Connection.Open();
                        }

                        oleReader = cmd.ExecuteReader();
                        // If the initial recordset is empty use the subfolder without \ to try to match it.
                        try
                        {
                            // The second attempt runs only when the first query returned nothing.
                            // Otherwise the first reader stays open and is read below.
                            if (!oleReader.HasRows)
                            {
                                Restore.UIControls.Manager.WriteLog("sqlReader1.HasRows(1) - " + oleReader.HasRows.ToString());
                                if (sqlFullPFolder != "")
                                {
                                    exactSubFolder = FirstSlash(sqlFullPFolder);
                                    if (sqlLPathID > 0)
                                    {
                                        // For long-path entries the retry matches on LPathID
                                        // rather than on a file name, and it compares SubFolder
                                        // for equality instead of with LIKE.
                                        cmd.CommandText = "SELECT * FROM FullCatalog" + " WHERE LPathID = " + sqlLPathID + " AND" + " SetNameID = " + sqlSetNameID + " AND SubFolder = '" + exactSubFolder.Replace("'", "''") + "'" + " AND Patch = 1" + " ORDER BY DateStamp DESC";
                                    }
                                    else
                                    {
                                        cmd.CommandText = "SELECT * FROM FullCatalog" + " WHERE [Filename] = '" + sqlPath.Replace("'", "''") + "'" + " AND" + " SetNameID = " + sqlSetNameID + " AND SubFolder = '" + exactSubFolder.Replace("'", "''") + "'" + " AND Patch = 1" + " ORDER BY DateStamp DESC";
                                    }
                                }
                                else if (sqlLPathID > 0)
                                {
                                    // With no FullPFolder, the retry keeps the ID < catalog ID
                                    // bound but switches to LPathID matching for long-path
                                    // entries.
                                    cmd.CommandText = "SELECT * FROM FullCatalog" + " WHERE LPathID = " + sqlLPathID + " AND" + " SetNameID = " + sqlSetNameID + " AND ID < " + sqlCatalogID + " AND Patch = 1" + " ORDER BY DateStamp DESC";
                                }
                                else
                                {
                                    cmd.CommandText = "SELECT * FROM FullCatalog" + " WHERE [Filename] = '" + sqlPath.Replace("'", "''") + "'" + " AND" + " SetNameID = " + sqlSetNameID + " AND ID < " + sqlCatalogID + " AND Patch = 1" + " ORDER BY DateStamp DESC";
                                }

                                // The empty first reader is closed before the command runs again,
                                // because the command and connection are shared.
                                oleReader.Close();
                                Restore.UIControls.Manager.WriteLog("QUERY 3 - " + cmd.CommandText);
                                if (cmd.Connection.State != System.Data.ConnectionState.Open)
                                {
                                    cmd.Connection.Open();
                                }

                                oleReader = cmd.ExecuteReader();
                            }
                        }
                        catch (Exception ex)
                        {
                            oleReader.Close();
                            Restore.UIControls.Manager.WriteLog("Excp - " + ex.Message);
                        }
                    }
                    catch (Exception ex)
                    {
                        oleReader.Close();
                        Restore.UIControls.Manager.WriteLog("Excp - " + ex.Message);
                    }

                    // A readable base row leads to copying that row and then checking its patch
                    // file (QUERY 4 and 5). No rows falls through to a direct Patch lookup of this
                    // entry's own path (QUERY 6).
                    if (oleReader.HasRows)
                    {
                        Restore.UIControls.Manager.WriteLog("sqlReader1.HasRows(2) - " + oleReader.HasRows.ToString());
                        // Only the first row is read, which is the newest one by DateStamp because
                        // of the ORDER BY above.
                        if (oleReader.Read())
                        {
                            // The base long path ID is reset before reading, so a row without
                            // LPathID cannot inherit a value.
                            baseLPathID = 0;
                            Restore.UIControls.Manager.WriteLog("step - 1");
                            if (oleReader["ID"] == null || oleReader["ID"] == DBNull.Value)
                            {
                                baseCatalogID = 0;
                            }
                            else
                            {
                                baseCatalogID = System.Convert.ToInt32(oleReader["ID"]);
                            }

                            // A DBNull Filename leaves basePath unset at this point. In that case
                            // the path can come only from the LongPaths lookup further down.
                            if (oleReader.GetValue(oleReader.GetOrdinal("Filename")) == DBNull.Value)
                            {
                                if (oleReader["LPathID"] == null || oleReader["LPathID"] == DBNull.Value)
                                {
                                    baseLPathID = 0;
                                }
                                else
                                {
                                    baseLPathID = System.Convert.ToInt32(oleReader["LPathID"]);
                                }
                            }
                            else
                            {
                                basePath = oleReader.GetString(oleReader.GetOrdinal("Filename"));
                            }

                            Restore.UIControls.Manager.WriteLog("step - 2");
                            // LPathID is read again here for every row, whichever way the Filename
                            // check went. So a positive value triggers the LongPaths lookup even
                            // when Filename held a path, and that lookup's result then replaces
                            // it.
                            if (oleReader["LPathID"] == null || oleReader["LPathID"] == DBNull.Value)
                            {
                                baseLPathID = 0;
                            }
                            else
                            {
                                baseLPathID = System.Convert.ToInt32(oleReader["LPathID"]);
                            }

                            // These typed getters need non-null values of the matching type. A
                            // DBNull in Extension, SetNameID, DateStamp or Attributes throws, and
                            // the outer handler then returns the HasFullInformation 2 result.
                            baseExt = oleReader.GetString(oleReader.GetOrdinal("Extension"));
                            baseSetNameID = oleReader.GetInt32(oleReader.GetOrdinal("SetNameID"));
                            baseDateStamp = oleReader.GetDateTime(oleReader.GetOrdinal("DateStamp"));
                            Restore.UIControls.Manager.WriteLog("step - 3");
                            // The stored Attributes value passes through GarleVikUI.DecryptString
                            // before use. The entry's own sqlAttributes, by contrast, are passed
                            // on exactly as cRestCopy held them.
                            baseAttributes = GarleVikUI.DecryptString(oleReader.GetString(oleReader.GetOrdinal("Attributes")));
                            if (oleReader["StoreMethod"] == null || oleReader["StoreMethod"] == DBNull.Value)
                            {
                                baseStoreMethod = 0;
                            }
                            else
                            {
                                baseStoreMethod = System.Convert.ToInt32(oleReader["StoreMethod"]);
                            }

                            if (oleReader["EncryptMethod"] == null || oleReader["EncryptMethod"] == DBNull.Value)
                            {
                                baseEncryptMethod = 0;
                            }
                            else
                            {
                                baseEncryptMethod = System.Convert.ToInt32(oleReader["EncryptMethod"]);
                            }

                            Restore.UIControls.Manager.WriteLog("step - 4");
                            if (oleReader["SubFolder"] == null || oleReader["SubFolder"] == DBNull.Value)
                            {
                                baseSubFolder = "";
                            }
                            else
                            {
                                baseSubFolder = System.Convert.ToString(oleReader["SubFolder"]);
                            }

                            // With StoreMethod 0 the store name is built from the base row's
                            // Filename plus this entry's sqlExt, not the base row's Extension. For
                            // example, report and txt give report.txt. Any other method uses the
                            // StoreName column.
                            if (baseStoreMethod == 0)
                            {
                                baseStoreName = oleReader.GetString(oleReader.GetOrdinal("Filename")) + "." + sqlExt;
                            }
                            else
                            {
                                baseStoreName = oleReader.GetString(oleReader.GetOrdinal("StoreName"));
                            }

                            Restore.UIControls.Manager.WriteLog("step - 5");
                            // Missing sizes become 0 instead of throwing, unlike the typed getters
                            // above.
                            if (oleReader["OrigSize"] == null || oleReader["OrigSize"] == DBNull.Value)
                            {
                                baseOrigSize = 0;
                            }
                            else
                            {
                                baseOrigSize = System.Convert.ToDouble(oleReader["OrigSize"]);
                            }

                            if (oleReader["PrepSize"] == null || oleReader["PrepSize"] == DBNull.Value)
                            {
                                basePrepSize = 0;
                            }
                            else
                            {
                                basePrepSize = System.Convert.ToDouble(oleReader["PrepSize"]);
                            }

                            // The base row reader is closed here, before the LongPaths and Patch
                            // queries reuse the command.
                            oleReader.Close();
                            Restore.UIControls.Manager.WriteLog("PatchType - " + sqlPatchType.ToString());
                            Restore.UIControls.Manager.WriteLog("FileName - " + cRestCopy.FileName);
                            Restore.UIControls.Manager.WriteLog("File - " + cRestCopy.File);
                            Restore.UIControls.Manager.WriteLog("LPathID - " + cRestCopy.LPathID);
                            // A positive base LPathID means the full path is stored in LongPaths.
                            // The first row's LongPath column replaces basePath.
                            if (baseLPathID > 0)
                            {
                                cmd.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + baseLPathID;
                                Restore.UIControls.Manager.WriteLog("QUERY 4 - " + cmd.CommandText);
                                if (cmd.Connection.State != System.Data.ConnectionState.Open)
                                {
                                    cmd.Connection.Open();
                                }

                                try
                                {
                                    oleReader2 = cmd.ExecuteReader();
                                    if (oleReader2.Read())
                                    {
                                        basePath = oleReader2.GetString(oleReader2.GetOrdinal("LongPath"));
                                    }

                                    oleReader2.Close();
                                }
                                catch (Exception ex)
                                {
                                    // A failed LongPaths lookup is only logged, and basePath keeps
                                    // the value taken from Filename, if any.
                                    oleReader2.Close();
                                    Restore.UIControls.Manager.WriteLog("Excp - " + ex.Message);
                                }
                            }

                            // The same 255-character rule as QUERY 1 picks between the
                            // LongPaths256 join and the plain FileName match, but this time for
                            // the base file's path.
                            if (basePath.Length > 255)
                            {
                                cmd.CommandText = "SELECT Top 1 P.* FROM ((Patch P " + " LEFT JOIN [Catalog] C ON C.SetNameID = P.SetNameID AND P.FileName = C.FileName) " + " LEFT JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.LPathID = C.LPathID) " + " WHERE (L.SourceFolder + '\\' + L.SourceFile) = '" + basePath.Replace("'", "''") + "' AND L.SetNameID = " + sqlSetNameID + " AND P.PatchStatus = 0";
                            }
                            else
                            {
                                cmd.CommandText = "SELECT * FROM Patch WHERE FileName = '" + basePath.Replace("'", "''") + "' AND SetNameID = " + sqlSetNameID + " AND PatchStatus = 0";
                            }

                            Restore.UIControls.Manager.WriteLog("QUERY 5 - " + cmd.CommandText);
                            if (cmd.Connection.State != System.Data.ConnectionState.Open)
                            {
                                cmd.Connection.Open();
                            }

                            try
                            {
                                oleReader2 = cmd.ExecuteReader();
                                // Here Patch rows are looked up for the base file rather than for
                                // this entry, so baseExists reports whether the base's patch file
                                // is on disk.
                                if (oleReader2.HasRows)
                                {
                                    while (oleReader2.Read())
                                    {
                                        // The patch row must belong to the base catalog ID found
                                        // above; as with QUERY 1, the matching row decides
                                        // baseExists.
                                        if (baseCatalogID == System.Convert.ToInt32(oleReader2["CatalogID"]))
                                        {
                                            sqlBasePatchName = GarleVikUI.AppendBS(getPatchRefPath()) + oleReader2.GetString(oleReader2.GetOrdinal("BasePatchName"));
                                            if (System.IO.File.Exists(sqlBasePatchName))
                                            {
                                                baseExists = true;
                                            }
                                            else
                                            {
                                                baseExists = false;
                                            }
                                            break;
                                        }
                                        else
                                        {
                                            baseExists = false;
                                        }
                                    }
                                }
                                else
                                {
                                    baseExists = false;
                                }

                                oleReader2.Close();
                            }
                            catch (Exception ex)
                            {
                                oleReader2.Close();
                                Restore.UIControls.Manager.WriteLog("Excp - " + ex.Message);
                            }
                        }

                        // This reader was already closed after the base row was copied; calling
                        // Close on it again here does nothing further.
                        oleReader.Close();
                    }
                    else
                    {
                        // With no base row in FullCatalog, the Patch table is searched for this
                        // entry's own path, using the same long-path rule.
                        oleReader.Close();
                        if (sqlPath.Length > 255)
                        {
                            cmd.CommandText = "SELECT Top 1 P.* FROM ((Patch P " + " LEFT JOIN [Catalog] C ON C.SetNameID = P.SetNameID AND P.FileName = C.FileName) " + " LEFT JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.LPathID = C.LPathID) " + " WHERE (L.SourceFolder + '\\' + L.SourceFile) = '" + sqlPath.Replace("'", "''") + "' AND  L.SetNameID = " + sqlSetNameID + " AND P.PatchStatus = 0";
                        }
                        else
                        {
                            cmd.CommandText = "SELECT * FROM Patch WHERE FileName = '" + sqlPath.Replace("'", "''") + "' AND SetNameID = " + sqlSetNameID + " AND PatchStatus = 0";
                        }

                        Restore.UIControls.Manager.WriteLog("QUERY 6 - " + cmd.CommandText);
                        if (cmd.Connection.State != System.Data.ConnectionState.Open)
                        {
                            cmd.Connection.Open();
                        }

                        try
                        {
                            oleReader2 = cmd.ExecuteReader();
                            if (oleReader2.HasRows)
                            {
                                // Unlike QUERY 1, no CatalogID comparison is made here. The first
                                // Patch row returned for the path decides sqlBasePatchName and
                                // baseExists.
                                if (oleReader2.Read())
                                {
                                    sqlBasePatchName = GarleVikUI.AppendBS(getPatchRefPath()) + oleReader2.GetString(oleReader2.GetOrdinal("BasePatchName"));
                                    if (System.IO.File.Exists(sqlBasePatchName))
                                    {
                                        baseExists = true;
                                    }
                                    else
                                    {
                                        baseExists = false;
                                    }
                                }
                                else
                                {
                                    baseExists = false;
                                }
                            }
                            else
                            {
                                baseExists = false;
                            }

                            oleReader2.Close();
                        }
                        catch (Exception ex)
                        {
                            oleReader2.Close();
                            Restore.UIControls.Manager.WriteLog("Excp - " + ex.Message);
                        }
                    }
                }
                else if (sqlDependentFolder != "" && sqlDependentFolder != null && sqlDependentFolder != "Full")
                {
                    // Marking the entry as dependent makes the result carry base information and
                    // the dependent folder even when the patch type is not 2.
                    bDependent = true;
                    if (bHasLongPath)
                    {
                        // bHasLongPath selects matching by long path ID. This query filters on the
                        // LongPathID column, whereas the PatchType 2 queries filter on LPathID.
                        cmd.CommandText = "SELECT * FROM FullCatalog WHERE LongPathID = " + sqlLPathID + " AND SetNameID = " + sqlSetNameID + " AND SubFolder LIKE '" + sqlDependentFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                    }
                    else
                    {
                        // Unlike the patch type 2 queries, these have no Patch = 1 filter and no
                        // ID bound. Any FullCatalog row for the file in a subfolder LIKE the
                        // dependent folder qualifies, newest first.
                        cmd.CommandText = "SELECT * FROM FullCatalog WHERE Filename = '" + sqlPath.Replace("'", "''") + "' AND SetNameID = " + sqlSetNameID + " AND SubFolder LIKE '" + sqlDependentFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                    }

                    Restore.UIControls.Manager.WriteLog("QUERY 7 - " + cmd.CommandText);
                    if (cmd.Connection.State != System.Data.ConnectionState.Open)
                    {
                        cmd.Connection.Open();
                    }
                    
                    try
                    {
                        oleReader = cmd.ExecuteReader();
                    }
                    catch (Exception)
                    {
                        // Do Nothing
                    }

                    // If the LIKE query found nothing, the retry compares SubFolder for equality
                    // against the value FirstSlash returns.
                    if (!oleReader.HasRows)
                    {
                        // FirstSlash is applied to sqlFullPFolder, the full-version folder, rather than to
                        // sqlDependentFolder.
                        exactSubFolder = FirstSlash(sqlFullPFolder);
                        if (bHasLongPath)
                        {
                            cmd.CommandText = "SELECT * FROM FullCatalog WHERE LongPathID = " + sqlLPathID + " AND SetNameID = " + sqlSetNameID + " AND SubFolder = '" + exactSubFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            cmd.CommandText = "SELECT * FROM FullCatalog WHERE Filename = '" + sqlPath.Replace("'", "''") + "' AND SetNameID = " + sqlSetNameID + " AND SubFolder = '" + exactSubFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                        }
                        
                        // The empty reader is closed before the command is executed again on the
                        // shared connection.
                        oleReader.Close();
                        Restore.UIControls.Manager.WriteLog("QUERY 8 - " + cmd.CommandText);
                        if (cmd.Connection.State != System.Data.ConnectionState.Open)
                        {
                            cmd.Connection.Open();
                        }
                        
                        oleReader = cmd.ExecuteReader();
                    }

                    // Only the newest matching row is used as the base. If no row is read, the
                    // base* locals keep their defaults and parentPatch stays 0.
                    if (oleReader.Read())
                    {
                        // Reading the base row repeats the patch type 2 column handling: nullable
                        // IDs and sizes default to 0, typed getters throw on DBNull, and
                        // Attributes are decrypted.
                        baseLPathID = 0;
                        if (oleReader["ID"] == null || oleReader["ID"] == DBNull.Value)
                        {
                            baseCatalogID = 0;
                        }
                        else
                        {
                            baseCatalogID = System.Convert.ToInt32(oleReader["ID"]);
                        }

                        if (oleReader.GetValue(oleReader.GetOrdinal("Filename")) == DBNull.Value)
                        {
                            if (oleReader["LPathID"] == null || oleReader["LPathID"] == DBNull.Value)
                            {
                                baseLPathID = 0;
                            }
                            else
                            {
                                baseLPathID = System.Convert.ToInt32(oleReader["LPathID"]);
                            }
                        }
                        else
                        {
                            basePath = oleReader.GetString(oleReader.GetOrdinal("Filename"));
                        }

                        // As in the patch type 2 branch, LPathID is reread for every row. In this
                        // branch, however, no LongPaths lookup follows, so a DBNull Filename
                        // leaves basePath null.
                        if (oleReader["LPathID"] == null || oleReader["LPathID"] == DBNull.Value)
                        {
                            baseLPathID = 0;
                        }
                        else
                        {
                            baseLPathID = System.Convert.ToInt32(oleReader["LPathID"]);
                        }

                        baseExt = oleReader.GetString(oleReader.GetOrdinal("Extension"));
                        baseSetNameID = oleReader.GetInt32(oleReader.GetOrdinal("SetNameID"));
                        baseDateStamp = oleReader.GetDateTime(oleReader.GetOrdinal("DateStamp"));
                        baseAttributes = GarleVikUI.DecryptString(oleReader.GetString(oleReader.GetOrdinal("Attributes")));
                        if (oleReader["StoreMethod"] == null || oleReader["StoreMethod"] == DBNull.Value)
                        {
                            baseStoreMethod = 0;
                        }
                        else
                        {
                            baseStoreMethod = System.Convert.ToInt32(oleReader["StoreMethod"]);
                        }

                        if (oleReader["EncryptMethod"] == null || oleReader["EncryptMethod"] == DBNull.Value)
                        {
                            baseEncryptMethod = 0;
                        }
                        else
                        {
                            baseEncryptMethod = System.Convert.ToInt32(oleReader["EncryptMethod"]);
                        }

                        if (oleReader["SubFolder"] == null || oleReader["SubFolder"] == DBNull.Value)
                        {
                            baseSubFolder = "";
                        }
                        else
                        {
                            baseSubFolder = System.Convert.ToString(oleReader["SubFolder"]);
                        }

                        // The same StoreMethod 0 rule applies here: the base Filename is combined
                        // with this entry's sqlExt.
                        if (baseStoreMethod == 0)
                        {
                            baseStoreName = oleReader.GetString(oleReader.GetOrdinal("Filename")) + "." + sqlExt;
                        }
                        else
                        {
                            baseStoreName = oleReader.GetString(oleReader.GetOrdinal("StoreName"));
                        }

                        if (oleReader["OrigSize"] == null || oleReader["OrigSize"] == DBNull.Value)
                        {
                            baseOrigSize = 0;
                        }
                        else
                        {
                            baseOrigSize = System.Convert.ToDouble(oleReader["OrigSize"]);
                        }

                        if (oleReader["PrepSize"] == null || oleReader["PrepSize"] == DBNull.Value)
                        {
                            basePrepSize = 0;
                        }
                        else
                        {
                            basePrepSize = System.Convert.ToDouble(oleReader["PrepSize"]);
                        }

                        // The base row's Patch column records whether the base is itself patched;
                        // only the value 1 leads to the Patch table lookup below.
                        if (oleReader.GetValue(oleReader.GetOrdinal("Patch")) == DBNull.Value)
                        {
                            parentPatch = 0;
                        }
                        else
                        {
                            parentPatch = oleReader.GetInt32(oleReader.GetOrdinal("Patch"));
                        }

                        // long paths
                        if (basePath.Length > 255)
                        {
                            // Lookup names longer than 255 characters are cut to their first 250.
                            // For example, a 300-character path keeps characters 0 through 249.
                            patchLookupName = basePath.Substring(0, 250);
                        }
                        else
                        {
                            patchLookupName = basePath;
                        }
                    }
                    // The reader is closed whether or not a row was read, before any further query
                    // runs.
                    oleReader.Close();

                    // When no base row was read, or the base is not patched, baseExists stays
                    // false for the dependent entry.
                    if (parentPatch == 1)
                    {
                        // long paths
                        if (cRestCopy.FileName.Length > 255)
                        {
                            // Truncation works as for the base path: names over 255 characters
                            // keep only their first 250 and are then matched exactly against
                            // Patch.FileName.
                            patchLookupName = cRestCopy.FileName.Substring(0, 250);
                        }
                        else
                        {
                            patchLookupName = cRestCopy.FileName;
                        }
                        
                        // patchLookupName is recomputed above from this entry's FileName, so the value
                        // taken from basePath just before is not used in this query.
                        cmd.CommandText = "SELECT * FROM Patch WHERE FileName = '" + patchLookupName.Replace("'", "''") + "' AND SetNameID = " + sqlSetNameID + " AND PatchStatus = 0";
                        Restore.UIControls.Manager.WriteLog("QUERY 9 - " + cmd.CommandText);
                        if (cmd.Connection.State != System.Data.ConnectionState.Open)
                        {
                            cmd.Connection.Open();
                        }

                        oleReader = cmd.ExecuteReader();
                        if (oleReader.HasRows)
                        {
                            // The loop has no break, and non-matching rows leave the flag
                            // unchanged. So the last row whose CatalogID equals the base catalog
                            // ID decides baseExists, unlike QUERY 1, which stops at the first
                            // match.
                            while (oleReader.Read())
                            {
                                if (baseCatalogID == System.Convert.ToInt32(oleReader["CatalogID"]))
                                {
                                    parentBasePatchName = GarleVikUI.AppendBS(getPatchRefPath()) + oleReader.GetString(oleReader.GetOrdinal("BasePatchName"));
                                    // The existence result decides baseExists, which is passed to
                                    // AddBaseInfo for dependent files.
                                    baseExists = System.IO.File.Exists(parentBasePatchName);
                                }
                            }
                        }

                        oleReader.Close();
                    }
                }

                if (sqlPlugIn == "Active Directory")
                {
                    machineName = System.Environment.MachineName;
                    if (GarleVikUI.hasActDir(machineName))
                    {
                    }
                }
                else if (sqlPlugIn == "SQL Server")
                {
                    // For SQL Server plug-in entries, the set's own SetNames row supplies the
                    // instance name and credentials needed for the restore.
                    cmd.CommandText = "SELECT * FROM SetNames WHERE ID = " + sqlSetNameID;
                    Restore.UIControls.Manager.WriteLog("QUERY 10 - " + cmd.CommandText);
                    if (cmd.Connection.State != System.Data.ConnectionState.Open)
                    {
                        cmd.Connection.Open();
                    }

                    oleReader2 = cmd.ExecuteReader();
                    if (oleReader2.HasRows)
                    {
                        if (oleReader2.Read())
                        {
                            // Missing columns become empty strings, so later length checks and
                            // assignments never see null.
                            if (oleReader2.GetValue(oleReader2.GetOrdinal("SQLInstance")) == DBNull.Value)
                            {
                                SQLInstance = "";
                            }
                            else
                            {
                                SQLInstance = oleReader2.GetString(oleReader2.GetOrdinal("SQLInstance"));
                            }

                            if (oleReader2.GetValue(oleReader2.GetOrdinal("SQLUser")) == DBNull.Value)
                            {
                                SQLUser = "";
                            }
                            else
                            {
                                // User and password pass through GarleVikUI.StringDecrypt, a
                                // different helper from the DecryptString used on file attributes.
                                SQLUser = GarleVikUI.StringDecrypt(oleReader2.GetString(oleReader2.GetOrdinal("SQLUser")));
                            }

                            if (oleReader2.GetValue(oleReader2.GetOrdinal("SQLPass")) == DBNull.Value)
                            {
                                SQLPass = "";
                            }
                            else
                            {
                                SQLPass = GarleVikUI.StringDecrypt(oleReader2.GetString(oleReader2.GetOrdinal("SQLPass")));
                            }
                        }
                    }

                    // The reader is closed even when the set row is missing; in that case the
                    // credentials stay empty.
                    oleReader2.Close();
                    Restore.UIControls.Manager.WriteLog("SQLInstance - " + SQLInstance);
                    Restore.UIControls.Manager.WriteLog("SQLUser - " + SQLUser.ToString());
                    // The password's value is not logged: a non-empty one prints as eight
                    // asterisks and an empty one as nothing.
                    Restore.UIControls.Manager.WriteLog("SQLPass - " + (SQLPass.Length > 0 ? "********" : ""));
                }

                // sqlPath is passed in two constructor positions. The base patch name is whichever
                // path the lookups above last set, or null if none ran.
                cRestore = new cRestore(sqlCatalogID, sqlPath, sqlExt, sqlSubFolder, sqlSetNameID, sqlDateStamp, sqlAttributes, sqlPath, sqlStoreMethod, sqlStoreName, sqlEncryptMethod, sqlPlugIn, sqlFile, sqlOrigSize, sqlPrepSize, sqlPatchType, sqlLastSetName, bPatchExists, sqlBasePatchName, sqlLPathID);
                // Credentials are copied for every plug-in; outside the SQL Server branch they are
                // the empty defaults.
                cRestore.SQLInstance = SQLInstance;
                cRestore.SQLUser = SQLUser;
                cRestore.SQLPass = SQLPass;
                // Patch type 2 and dependent entries receive the whole base row through
                // AddBaseInfo, with basePath supplied twice, as sqlPath is in the constructor. A
                // type 1 entry without a dependent folder gets only the existence flag, and any
                // other type gets neither.
                if (sqlPatchType == 2 || bDependent)
                {
                    cRestore.AddBaseInfo(baseCatalogID, basePath, baseExt, baseSubFolder, baseSetNameID, baseDateStamp, baseAttributes, basePath, baseStoreMethod, baseStoreName, baseEncryptMethod, baseOrigSize, basePrepSize, baseExists);
                }
                else if (sqlPatchType == 1)
                {
                    cRestore.bBaseExists = baseExists;
                }

                // The dependent folder is copied only for entries that went through the dependent
                // branch above.
                if (bDependent)
                {
                    cRestore.HasDependentFile = true;
                    cRestore.DependentFolder = sqlDependentFolder;
                }

                if (sqlPlugIn == "SQL Server")
                {
                    // Do Nothing
                }
                else if (sqlPlugIn == "Active Directory")
                {
                    machineName = System.Environment.MachineName;
                }

                // 1 marks a record whose lookups all completed without reaching the outer handler;
                // inner lookup errors are logged but still end here.
                cRestore.HasFullInformation = 1;
            }
            catch (Exception ex)
            {
                // Any exception outside the inner handlers discards everything gathered so far.
                // The caller receives a blank cRestore flagged with HasFullInformation 2 instead
                // of a partly filled one.
                Restore.UIControls.Manager.WriteLog("Error in PopulateRestore(cRestore) - " + ex.Message);
                cRestore = new cRestore();
                cRestore.HasFullInformation = 2;
                return cRestore;
            }

            return cRestore;
        }
    }
}
