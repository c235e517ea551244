
namespace CalbeZo
{
    using System;
    using System.IO;
    using Restore.UIControls;
    using System.Data.SqlClient;

    public partial class calbeZo : System.Windows.Forms.Form
    {
        /// <summary>
        /// Builds a restore record for one catalog entry: resolves the patch base file and any
        /// dependent folder, checks the base exists on disk, and for SQL Server set names reads the
        /// instance login. On any exception it returns an empty record with HasFullInformation = 2;
        /// on success HasFullInformation = 1.
        /// </summary>
        private cRestore PopulateRestore_forSQLDB_New(cRestore cRestCopy)
        {

            Manager.WriteLog("CALLING PopulateRestore_SQLDB(cRestore)...");
            string script = null;
            string extension;
            long catID;
            DateTime dt;
            string attrib;
            Int32 method;
            string sname;
            Int32 encrMethod;
            string subFolder;
            double oSize;
            double pSize;
            long patchType;
            string plugin;
            string DepFolder;
            string fullPFolder;
            bool bPatchExists;
            long longPathID = 0;
            bool bPathID = false;
            string lPath;
            long rCatalogID = 0;
            string filename = null;
            string rName = null;
            string patchRefPath = null;
            string rPatchName = null;
            long setnameID = 0;
            DateTime rDate = new DateTime();
            string rAttrib = null;
            int rStoreMethod = 0;
            string rStoreName = null;
            int rEncryptMethod = 0;
            string rSubFolder = null;
            double rOrigSize = 0;
            double rPrepSize = 0;
            string rPath = null;
            string machineName = null;

            bool bBase = false;
            long rSetNameID = 0;
            string exactSubFolder;
            long rLongPathID = 0;
            string rExtension = null;
            bool bDepFolder = false;
            long lPatch = 0;
            string parentBasePatchPath = null;

            Restore.UIControls.cRestore restore;


            try
            {
                string sqlInstance = ""; string sqlUser = ""; string sqlPass = "";

                SqlCommand iCmd = new SqlCommand();
                iCmd.Connection = sqlConn;
                //original information based on selection - cRestCopy - defining this way in case of SQL exception
                //*************************************************************************************************
                catID = cRestCopy.RcdID;                //unique ID from FullCatalog
                // When bPathID is true the name lives in the LongPaths table, and the queries
                // below match on longPathID instead of the file name.
                bPathID = cRestCopy.bPathID;            //if bool = FALSE then string file is in cRestCopy.FileName else a Longpath ID is in RestoreLongPath
                longPathID = cRestCopy.LPathID;
                filename = cRestCopy.FileName;          //filename of item
                rPath = cRestCopy.File;                 //FULL PATH of item
                extension = cRestCopy.Ext;              //what is the extension of the file
                setnameID = cRestCopy.SNID;             //what is the set name ID for the file
                dt = cRestCopy.DateStamp;               //what is the date stamp of the file
                attrib = cRestCopy.Attrib;              //what are the attributes of the file
                method = cRestCopy.StoreMethod;         //how is the file stored?  Either encrypted original or modified
                sname = cRestCopy.StoreName;            //if modified, what is the extension
                encrMethod = cRestCopy.EncryptMethod;   //how was the file encrypted
                subFolder = cRestCopy.SubFolder;        //subfolder information for the file
                oSize = cRestCopy.OrigSize;             //original uncompressed file size
                pSize = cRestCopy.PrepSize;             //compressed file size
                patchType = cRestCopy.PatchType;        //if patch is non-zero - how is the file patching being done
                plugin = cRestCopy.PlugIn;              //what plugin is being used to collect the file
                DepFolder = cRestCopy.DependentFolder;  //does the file *have* a dependent folder - for HyperV restores only
                fullPFolder = cRestCopy.FullPFolder;    //if patching, what is the full patch folder where the base is located
                bPatchExists = cRestCopy.bPatchExists;  //defines if the base file is located

                //if the patch type is for traditional patching (i.e. using the key to patch a file)
                if (patchType == 1) 
                {
                    // Names longer than 255 characters are cut to their first 250, which must
                    // match how names are stored in Patch.FileName, or the lookup finds nothing. A
                    // 300-character name is looked up by its first 250 characters.
                    if (filename.Length > 255)
                        lPath = filename.Substring(0, 250);
                    else
                        lPath = filename;

                    //we need to see if the patch has the original base
                    script = "SELECT * FROM Patch WHERE FileName = '" + lPath.Replace("'", "''") + "' AND SetNameID = " + setnameID + " AND PatchStatus = 0";
                    // The query is built by string concatenation; single quotes in names are
                    // doubled so a name such as O'Brien.doc stays inside the literal.
                    iCmd.CommandText = script;
                    Manager.WriteLog("QUERY 1 - " + iCmd.CommandText);
                    // The same command and shared connection are reused for every query in this
                    // method, so each step reopens the connection only if something closed it.
                    if (iCmd.Connection.State != System.Data.ConnectionState.Open)
                        iCmd.Connection.Open();
                    // Only one reader may be open on the connection at a time, so every reader
                    // below is closed before the next ExecuteReader call.
                    System.Data.SqlClient.SqlDataReader iReader = iCmd.ExecuteReader();
                    try
                    {
                        //we need to cycle through the patch info to get the exact information 
                        //(if there is an exact match, move on; else, keep cycling throuh untill the end)
                        if (iReader.HasRows)
                        {
                            // Rows are read until one matches the catalog ID; the loop stops
                            // there, so that row decides bBase.
                            while (iReader.Read())
                            {
                                // A Patch row belongs to this file only when its CatalogID equals
                                // the selected FullCatalog ID; other versions of the same name in
                                // the set are ignored.
                                if (catID == iReader.GetInt32(iReader.GetOrdinal("CatalogID")))
                                {
                                    //find the base
                                    rPatchName = GarleVikUI.AppendBS(getPatchRefPath()) + iReader.GetString(iReader.GetOrdinal("BasePatchName"));

                                    //does the base patch exist
                                    if (File.Exists(rPatchName))
                                        bBase = true;
                                    else
                                        bBase = false;
                                    break;
                                }
                                else
                                    bBase = false;
                            }
                        }
                        else
                            bBase = false;

                        // The reader is closed on both the normal and the exception path.
                        // Exceptions here are swallowed, so bBase keeps whatever value it had when
                        // the failure happened.
                        iReader.Close();
                    }
                    catch (Exception iEx)
                    {
                        iReader.Close();
                    }
                }

                //If the file was patched with a folder containing all the patch information
                if (patchType == 2) 
                {
                    //determine the patch level this current file would have - we are trying to find the patch LOWER in the full chain
                    if (fullPFolder != "")
                    {
                        // With a full patch folder the search is limited to rows whose SubFolder
                        // matches it (LIKE, so % and _ in the folder act as wildcards). Without
                        // one it looks for older rows (ID < catID). Newest DateStamp comes first
                        // either way.
                        if (bPathID)
                        {
                            script = "SELECT * FROM FullCatalog WHERE LongPathID = " + longPathID + " AND SetNameID = " + setnameID + " AND SubFolder LIKE '" + fullPFolder.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            script = "SELECT * FROM FullCatalog WHERE Filename = '" + filename.Replace("'", "''") + "' AND SetNameID = " + setnameID + " AND SubFolder LIKE '" + fullPFolder.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }
                    else
                    {
                        if (bPathID)
                        {
                            script = "SELECT * FROM FullCatalog WHERE LongPathID = " + longPathID + " AND SetNameID = " + setnameID + " AND ID < " + catID + " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            script = "SELECT * FROM FullCatalog WHERE Filename = '" + filename.Replace("'", "''") + "' AND SetNameID = " + setnameID + " AND ID < " + catID + " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }

                    /*This is to basically execute the query from above and see if we have any rows or not.  If there are no rows - this means that we might have a dependent folder to test (i.e. the original parent)
                    *  
                    */
                    iCmd.CommandText = script;
                    // This query only tests whether any row exists. If none does, script is
                    // replaced below by a fallback query, and that query is the one run as query
                    // 3.
                    Manager.WriteLog("QUERY 2 - " + iCmd.CommandText);
                    if (iCmd.Connection.State != System.Data.ConnectionState.Open)
                        iCmd.Connection.Open();
                    System.Data.SqlClient.SqlDataReader iReader = iCmd.ExecuteReader();
                    try
                    {
                        // When rows exist the reader is closed without changing script, so query 3
                        // runs the same query again.
                        if (!iReader.HasRows) 
                        {
                            //we need to create the path that is dependent upon the current object being processed 
                            //(this corresponds with the dependent folder)
                            if (fullPFolder != "")
                            {
                                // FirstSlash derives the alternative SubFolder from the full patch
                                // folder. This fallback uses exact equality rather than LIKE.
                                exactSubFolder = FirstSlash(fullPFolder);
                                if (bPathID)
                                {
                                    script = "SELECT * FROM FullCatalog WHERE LongPathID = " + longPathID + " AND SetNameID = " + setnameID + " AND SubFolder = '" + exactSubFolder.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                                }
                                else
                                {
                                    script = "SELECT * FROM FullCatalog WHERE Filename = '" + filename.Replace("'", "''") + "' AND SetNameID = " + setnameID + " AND SubFolder = '" + exactSubFolder.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
                                }

                            }
                            else
                            {
                                if (bPathID)
                                {
                                    script = "SELECT * FROM FullCatalog WHERE LongPathID = " + longPathID + " AND SetNameID = " + setnameID + " AND ID < " + catID + " AND Patch = 1 ORDER BY DateStamp DESC";
                                }
                                else
                                {
                                    script = "SELECT * FROM FullCatalog WHERE Filename = '" + filename.Replace("'", "''") + "' AND SetNameID = " + setnameID + " AND ID < " + catID + " AND Patch = 1 ORDER BY DateStamp DESC";
                                }
                            }

                            //we do not need to read the information - only to see if any rows exist
                            iReader.Close();
                        }
                        else
                            iReader.Close();
                    }
                    catch (Exception iEx)
                    {
                        iReader.Close();
                    }

                    //we need to execute the underlying query to see if we can find the lower level information descrbing the patched files
                    iCmd.CommandText = script;
                    Manager.WriteLog("QUERY 3 - " + iCmd.CommandText);
                    if (iCmd.Connection.State != System.Data.ConnectionState.Open)
                        iCmd.Connection.Open();
                    // Query 3 runs either the original query or the fallback, whichever script
                    // holds at this point.
                    iReader = iCmd.ExecuteReader();
                    try
                    {
                        //there are rows in the select, thus we found something
                        if (iReader.HasRows)
                        {
                            // Only the first (newest) row is used as the base record.
                            if (iReader.Read())
                            {
                                rLongPathID = 0;
                                rCatalogID = iReader.GetInt32(iReader.GetOrdinal("ID"));

                                //determine the patch alignments
                                if (iReader.GetValue(iReader.GetOrdinal("Filename")) == System.DBNull.Value)
                                {
                                    // A null Filename means the name is held in LongPaths; the
                                    // path ID is kept so the long name can be fetched after this
                                    // reader is closed.
                                    rLongPathID = iReader.GetInt32(iReader.GetOrdinal("LongpathID"));
                                }
                                else
                                {
                                    rName = iReader.GetString(iReader.GetOrdinal("Filename"));
                                }

                                rExtension = iReader.GetString(iReader.GetOrdinal("Extension"));
                                rSetNameID = iReader.GetInt32(iReader.GetOrdinal("SetNameID"));
                                rDate = iReader.GetDateTime(iReader.GetOrdinal("DateStamp"));
                                // Attributes are stored encrypted in the catalog and are decrypted
                                // before they go into the base record.
                                rAttrib = GarleVikUI.DecryptString(iReader.GetString(iReader.GetOrdinal("Attributes")));
                                if (iReader.GetValue(iReader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                                {
                                    rStoreMethod = 0;
                                }
                                else
                                {
                                    rStoreMethod = iReader.GetInt32(iReader.GetOrdinal("StoreMethod"));
                                }
                                if (rStoreMethod == 0)
                                {
                                    // StoreMethod 0, or null, means the file was stored under its
                                    // own name, so the store name is Filename plus the extension
                                    // of the selected file, not the base row's extension. For
                                    // example, Report with extension docx gives Report.docx.
                                    rStoreName = iReader.GetString(iReader.GetOrdinal("Filename")) + "." + extension;
                                }
                                else
                                {
                                    rStoreName = iReader.GetString(iReader.GetOrdinal("StoreName"));
                                }
                                if (iReader.GetValue(iReader.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                                {
                                    rEncryptMethod = 0;
                                }
                                else
                                {
                                    rEncryptMethod = iReader.GetInt32(iReader.GetOrdinal("EncryptMethod"));
                                }
                                if (iReader.GetValue(iReader.GetOrdinal("SubFolder")) == System.DBNull.Value)
                                {
                                    rSubFolder = "";
                                }
                                else
                                {
                                    rSubFolder = iReader.GetString(iReader.GetOrdinal("SubFolder"));
                                }
                                // A missing size column in the row is treated as 0, just like a
                                // null size.
                                if (iReader["OrigSize"] == null || iReader["OrigSize"] == System.DBNull.Value)
                                    rOrigSize = 0;
                                else
                                    rOrigSize = Convert.ToDouble(iReader["OrigSize"]);

                                if (iReader["PrepSize"] == null || iReader["PrepSize"] == System.DBNull.Value)
                                    rPrepSize = 0;
                                else
                                    rPrepSize = Convert.ToDouble(iReader["PrepSize"]);


                                // lPath is taken from rName here; if Filename was null, rName is
                                // still null and lPath is set from the long path after the
                                // LongPaths lookup below.
                                if (rName != null && rName.Length > 255)
                                    lPath = rName.Substring(0, 250);
                                else
                                    lPath = rName;

                                // The reader must be closed before the LongPaths and Patch queries
                                // run on the same connection.
                                iReader.Close();
                                if (rLongPathID > 0)
                                {
                                    // This replaces rName with the full long path, which
                                    // AddBaseInfo receives as both name and file.
                                    iCmd.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + rLongPathID;
                                    Manager.WriteLog("QUERY 4 - " + iCmd.CommandText);
                                    if (iCmd.Connection.State != System.Data.ConnectionState.Open)
                                        iCmd.Connection.Open();
                                    System.Data.SqlClient.SqlDataReader kReader = iCmd.ExecuteReader();
                                    try
                                    {
                                        if (kReader.Read())
                                        {
                                            rName = kReader.GetString(kReader.GetOrdinal("LongPath"));
                                            lPath = rName.Length > 255 ? rName.Substring(0, 250) : rName;
                                        }

                                        kReader.Close();
                                    }
                                    catch (Exception iEx)
                                    {
                                        kReader.Close();
                                    }
                                }

                                //we need to see if the patch has the original base
                                script = "SELECT * FROM Patch WHERE FileName = '" + lPath.Replace("'", "''") + "' AND SetNameID = " + setnameID + " AND PatchStatus = 0";
                                // The Patch lookup filters on setnameID of the selected file while
                                // matching CatalogID against the base row found above.
                                iCmd.CommandText = script;
                                Manager.WriteLog("QUERY 5 - " + iCmd.CommandText);
                                if (iCmd.Connection.State != System.Data.ConnectionState.Open)
                                    iCmd.Connection.Open();
                                System.Data.SqlClient.SqlDataReader pReader = iCmd.ExecuteReader();
                                try
                                {
                                    if (pReader.HasRows)
                                    {
                                        // As in query 1, the matching row decides bBase.
                                        while (pReader.Read())
                                        {
                                            if (rCatalogID == pReader.GetInt32(pReader.GetOrdinal("CatalogID")))
                                            {
                                                rPatchName = GarleVikUI.AppendBS(getPatchRefPath()) + pReader.GetString(pReader.GetOrdinal("BasePatchName"));

                                                if (File.Exists(rPatchName))
                                                    bBase = true;
                                                else
                                                    bBase = false;
                                                break;
                                            }
                                            else
                                                bBase = false;
                                        }
                                    }
                                    else
                                        bBase = false;

                                    pReader.Close();
                                }
                                catch (Exception iEx)
                                {
                                    pReader.Close();
                                }
                            }
                            else
                                iReader.Close();
                        }
                        else
                        {
                            iReader.Close();

                            // When no lower patch row exists, the selected file's own name is used
                            // to look for its base.
                            if (filename.Length > 255)
                                lPath = filename.Substring(0, 250);
                            else
                                lPath = filename;

                            //we need to see if the patch has the original base
                            script = "SELECT * FROM Patch WHERE FileName = '" + lPath.Replace("'", "''") + "' AND SetNameID = " + setnameID + " AND PatchStatus = 0";
                            iCmd.CommandText = script;
                            Manager.WriteLog("QUERY 6 - " + iCmd.CommandText);
                            if (iCmd.Connection.State != System.Data.ConnectionState.Open)
                                iCmd.Connection.Open();
                            System.Data.SqlClient.SqlDataReader pReader = iCmd.ExecuteReader();
                            try
                            {
                                //we need to cycle through the patch info to get the exact information 
                                //(if there is an exact match, move on; else, keep cycling throuh untill the end)
                                if (pReader.HasRows)
                                {
                                    // Only the first Patch row is considered here, without
                                    // checking CatalogID, unlike the other Patch lookups.
                                    if (pReader.Read())
                                    {
                                        rPatchName = GarleVikUI.AppendBS(getPatchRefPath()) + pReader.GetString(pReader.GetOrdinal("BasePatchName"));

                                        //does the base patch exist
                                        if (File.Exists(rPatchName))
                                            bBase = true;
                                        else
                                            bBase = false;
                                    }
                                    else
                                        bBase = false;
                                }
                                else
                                    bBase = false;

                                pReader.Close();
                            }
                            catch (Exception iEx)
                            {
                                pReader.Close();
                            }
                        }
                    }
                    catch (Exception iEx)
                    {
                        iReader.Close();
                    }

                }
                //we need to determine if the patch is from the original dependant folder -- this can only be found in the HyperV file system; otherwise, it is null.
                else if (DepFolder != "" && DepFolder != null && DepFolder != "Full")
                {
                    //we are doing a patch folder - so we need to search the database again to find the parent.
                    bDepFolder = true;

                    // The dependent-folder search does not filter on Patch, so it can match an
                    // unpatched parent row.
                    if (bPathID)
                    {
                        script = "SELECT * FROM FullCatalog WHERE LongPathID = " + longPathID + " AND SetNameID = " + setnameID + " AND SubFolder LIKE '" + DepFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                    }
                    else
                    {
                        script = "SELECT * FROM FullCatalog WHERE Filename = '" + filename.Replace("'", "''") + "' AND SetNameID = " + setnameID + " AND SubFolder LIKE '" + DepFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                    }

                    /*This is to execute a query to see if we can find the dependent parents. Else - we need to search for the file*/
                    iCmd.CommandText = script;
                    Manager.WriteLog("QUERY 7 - " + iCmd.CommandText);
                    if (iCmd.Connection.State != System.Data.ConnectionState.Open)
                        iCmd.Connection.Open();
                    System.Data.SqlClient.SqlDataReader iReader = iCmd.ExecuteReader();
                    try
                    {
                        //we have no rows from the first search; thus, we need to try another pattern
                        if (!iReader.HasRows)
                        {
                            //the patch name will be a "FULL" subfolder pattern
                            exactSubFolder = FirstSlash(fullPFolder);
                            if (bPathID)
                            {
                                script = "SELECT * FROM FullCatalog WHERE LongPathID = " + longPathID + " AND SetNameID = " + setnameID + " AND SubFolder = '" + exactSubFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                script = "SELECT * FROM FullCatalog WHERE Filename = '" + filename.Replace("'", "''") + "' AND SetNameID = " + setnameID + " AND SubFolder = '" + exactSubFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
                            }

                            /*We do not need to read anything from the record becuase we already have this information - we are using the information to see if ANY rows return*/
                            iReader.Close();
                        }
                        else
                            iReader.Close();
                    }
                    catch (Exception iEx)
                    {
                        iReader.Close();
                    }

                    /*This is to read the proper information*/
                    iCmd.CommandText = script;
                    Manager.WriteLog("QUERY 8 - " + iCmd.CommandText);
                    if (iCmd.Connection.State != System.Data.ConnectionState.Open)
                        iCmd.Connection.Open();
                    // The first row read supplies the parent record, whichever query produced it.
                    iReader = iCmd.ExecuteReader();
                    try
                    {
                        //found the name of the patch
                        if (iReader.Read())
                        {
                            rLongPathID = 0;
                            rCatalogID = iReader.GetInt32(iReader.GetOrdinal("ID"));

                            if (iReader.GetValue(iReader.GetOrdinal("Filename")) == System.DBNull.Value)
                            {
                                rLongPathID = iReader.GetInt32(iReader.GetOrdinal("LongpathID"));
                            }
                            else
                            {
                                rName = iReader.GetString(iReader.GetOrdinal("Filename"));
                            }

                            rExtension = iReader.GetString(iReader.GetOrdinal("Extension"));
                            rSetNameID = iReader.GetInt32(iReader.GetOrdinal("SetNameID"));
                            rDate = iReader.GetDateTime(iReader.GetOrdinal("DateStamp"));
                            rAttrib = GarleVikUI.DecryptString(iReader.GetString(iReader.GetOrdinal("Attributes")));
                            if (iReader.GetValue(iReader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                            {
                                rStoreMethod = 0;
                            }
                            else
                            {
                                rStoreMethod = iReader.GetInt32(iReader.GetOrdinal("StoreMethod"));
                            }
                            if (rStoreMethod == 0)
                            {
                                rStoreName = iReader.GetString(iReader.GetOrdinal("Filename")) + "." + extension;
                            }
                            else
                            {
                                rStoreName = iReader.GetString(iReader.GetOrdinal("StoreName"));
                            }
                            if (iReader.GetValue(iReader.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                            {
                                rEncryptMethod = 0;
                            }
                            else
                            {
                                rEncryptMethod = iReader.GetInt32(iReader.GetOrdinal("EncryptMethod"));
                            }
                            if (iReader.GetValue(iReader.GetOrdinal("SubFolder")) == System.DBNull.Value)
                            {
                                rSubFolder = "";
                            }
                            else
                            {
                                rSubFolder = iReader.GetString(iReader.GetOrdinal("SubFolder"));
                            }

                            if (iReader["OrigSize"] == null || iReader["OrigSize"] == System.DBNull.Value)
                                rOrigSize = 0;
                            else
                                rOrigSize = Convert.ToDouble(iReader["OrigSize"]);

                            if (iReader["PrepSize"] == null || iReader["PrepSize"] == System.DBNull.Value)
                                rPrepSize = 0;
                            else
                                rPrepSize = Convert.ToDouble(iReader["PrepSize"]);

                            // The Patch flag of the parent decides whether a base file is searched
                            // for below. A null value counts as not patched.
                            if (iReader.GetValue(iReader.GetOrdinal("Patch")) == System.DBNull.Value)
                            {
                                lPatch = 0;
                            }
                            else
                            {
                                lPatch = iReader.GetInt32(iReader.GetOrdinal("Patch"));
                            }

                            // A null Filename leaves rName null here, and this line throws into
                            // the catch.
                            if (rName.Length > 255)
                                lPath = rName.Substring(0, 250);
                            else
                                lPath = rName;
                        }
                        iReader.Close();
                    }
                    catch (Exception iEx)
                    {
                        iReader.Close();
                    }

                    //we have patched the file, so we need to see if the parent is a patch
                    if (lPatch == 1)
                    {
                        // The Patch lookup uses the selected file's name with the parent's catalog
                        // ID.
                        if (cRestCopy.FileName.Length > 255)
                            lPath = cRestCopy.FileName.Substring(0, 250);
                        else
                            lPath = cRestCopy.FileName;

                        //we need to see if the patch has the original base
                        script = "SELECT * FROM Patch WHERE FileName = '" + lPath.Replace("'", "''") + "' AND SetNameID = " + setnameID + " AND PatchStatus = 0";
                        iCmd.CommandText = script;
                        Manager.WriteLog("QUERY 9 - " + iCmd.CommandText);
                        if (iCmd.Connection.State != System.Data.ConnectionState.Open)
                            iCmd.Connection.Open();
                        System.Data.SqlClient.SqlDataReader pReader = iCmd.ExecuteReader();
                        try
                        {
                            if (pReader.HasRows)
                            {
                                while (pReader.Read())
                                {
                                    if (rCatalogID == pReader.GetInt32(pReader.GetOrdinal("CatalogID")))
                                    {
                                        parentBasePatchPath = GarleVikUI.AppendBS(getPatchRefPath()) + pReader.GetString(pReader.GetOrdinal("BasePatchName"));

                                        // The existence result decides bBase, which is passed to
                                        // AddBaseInfo.
                                        bBase = File.Exists(parentBasePatchPath);
                                    }
                                }
                            }

                            pReader.Close();
                        }
                        catch (Exception iEx)
                        {
                            pReader.Close();
                        }
                    }
                }

                // The Active Directory branch only computes machineName and calls hasActDir;
                // neither result is placed in the record.
                if (plugin == "Active Directory")
                {
                    machineName = System.Environment.MachineName;

                    if (GarleVikUI.hasActDir(machineName))
                    {
                    }
                }
                else if (plugin == "SQL Server")
                {
                    // For SQL Server backups the instance login is read from the set name row. A
                    // null column becomes an empty string.
                    script = "SELECT * FROM SetNames WHERE ID = " + setnameID;
                    iCmd.CommandText = script;
                    Manager.WriteLog("QUERY 10 - " + iCmd.CommandText);
                    if (iCmd.Connection.State != System.Data.ConnectionState.Open)
                        iCmd.Connection.Open();
                    System.Data.SqlClient.SqlDataReader iReader = iCmd.ExecuteReader();
                    try
                    {
                        if (iReader.HasRows)
                        {
                            if (iReader.Read())
                            {
                                if (iReader.GetValue(iReader.GetOrdinal("SQLInstance")) == System.DBNull.Value)
                                {
                                    sqlInstance = "";
                                }
                                else
                                {
                                    sqlInstance = iReader.GetString(iReader.GetOrdinal("SQLInstance"));
                                }

                                if (iReader.GetValue(iReader.GetOrdinal("SQLUser")) == System.DBNull.Value)
                                {
                                    sqlUser = "";
                                }
                                else
                                {
                                    // User name and password are stored encrypted and are
                                    // decrypted before they are put on the record, so the record
                                    // holds them in clear text.
                                    sqlUser = GarleVikUI.StringDecrypt(iReader.GetString(iReader.GetOrdinal("SQLUser")));
                                }

                                if (iReader.GetValue(iReader.GetOrdinal("SQLPass")) == System.DBNull.Value)
                                {
                                    sqlPass = "";
                                }
                                else
                                {
                                    sqlPass = GarleVikUI.StringDecrypt(iReader.GetString(iReader.GetOrdinal("SQLPass")));
                                }
                            }

                        }

                        // If no row is found, the instance, user and password stay empty strings.
                        iReader.Close();
                    }
                    catch (Exception iEx)
                    {
                        iReader.Close();
                    }
                }
            
                //pass back the original date
                restore = new cRestore(catID, filename, extension, subFolder, setnameID, dt, 
                    attrib, filename, method, sname, encrMethod, plugin, rPath, oSize, pSize, patchType, 
                    patchRefPath, bPatchExists, rPatchName, longPathID);

                //initial information (SQL Instance Info)
                restore.SQLInstance = sqlInstance;
                // These values are set even for non-SQL plugins, where they remain empty.
                restore.SQLUser = sqlUser;
                restore.SQLPass = sqlPass;


                // Base information is attached when a lower patch or dependent parent was searched
                // for. If nothing was found, the defaults are passed: ID 0, null names, minimum
                // date.
                if (patchType == 2 || bDepFolder)
                {
                    restore.AddBaseInfo(rCatalogID, rName, rExtension, rSubFolder, rSetNameID, rDate, rAttrib, rName, 
                        rStoreMethod, rStoreName, rEncryptMethod, rOrigSize, rPrepSize, bBase);
                }
                else if (patchType == 1)
                {
                    // Traditional patching records only whether the base exists, not the base's
                    // catalog details.
                    restore.bBaseExists = bBase;
                }

                if (bDepFolder)
                {
                    //patched via HyperV and we need to add the folder name into the structure
                    restore.HasDependentFile = true;
                    // Only the dependent-folder path marks the record as having a dependent file.
                    restore.DependentFolder = DepFolder;
                }

                //information based on activedirectory depending upon if we are pulling from a system or from a backup image
                if (plugin == "SQL Server")
                {
                }
                else if (plugin == "Active Directory")
                {
                    machineName = System.Environment.MachineName;
                }

                //SUCCESS
                restore.HasFullInformation = 1;
            }


            catch (Exception iEx)
            {
                // Any failure, including one inside a reader block that was rethrown by Close,
                // discards all partial results and returns an empty record marked 2.
                Manager.WriteLog("Error in PopulateRestore_SQLDB() - " + iEx.Message);
                restore = new cRestore();
                restore.HasFullInformation = 2;
            }

            return restore;
        }
    }
}
