/*
 * Builds a cRestore object from one catalog row so the file it describes can be restored.
 * PopulateRestore reads every column it needs from the caller's reader, closes that reader, and
 * then runs follow-up queries on the connection from getSQLConnection. Entries with Patch = 1 look
 * up their own base patch in the Patch table. Entries with Patch = 2 first find the newest
 * matching Patch = 1 catalog entry and then that entry's base patch. A base patch counts as
 * present only if its file exists under getPatchRefPath. An Active Directory plugin entry can stop
 * the restore by returning null, and any exception yields an empty cRestore instead.
 */
using System;
using System.Data;
using System.Text;
using System.Windows.Forms;
using System.Data.OleDb;
using System.Data.SqlClient;

using Restore.UIControls;

namespace JalriLin
{
    public partial class jalriLin : Form
    {
		/// <summary>
		/// The reader must already be positioned on a catalog row, since only Get calls are made on
		/// it, and it is closed partway through. The caller can't read further rows from it after
		/// this returns. Return values differ by outcome: null when the Active Directory check
		/// refuses, an empty cRestore after any exception, and a filled cRestore otherwise.
		/// </summary>
		private cRestore PopulateRestore(SqlDataReader sqlReader)
        {
            Manager.WriteLog("CALLING PopulateRestore(sqldb)...");

            string dbfile = null;
            string dbext = null;
            long dbID;
            long dbsetnameID;
            DateTime dbdatestamp;
            string dbattributes;
            int storemethod;
            string pstorename;
            int encryptmethod;

            string dbsubfolder;
            double dborigsize;
            double dbprepsize;
            string basepatchpath = null;
            // The dbbp locals describe the base entry of a Patch = 2 entry. If no base catalog row
            // is found they keep these defaults, and AddBaseInfo receives zeros and nulls.
            long dbbpID = 0;
            long dbbpsetnameID = 0;
            DateTime dbbpdatestamp;

            string dbbpattributes = null;
            int dbbpstoremethod = 0;
            string dbbpstorename = null;
            int dbbpencryptmethod = 0;
            string dbbpsubfolder = null;
            double dbbporigsize = 0;
            double dbbpprepsize = 0;

            // With no base row this stays DateTime.MinValue, which is the value new DateTime()
            // gives.
            dbbpdatestamp = new System.DateTime();

            // This stays false unless a matching Patch row is found and its base patch file exists
            // on disk.
            bool basepatchexists = false;

            string plugin;
            string fullpluginpath;

            string basepluginpath = null;

            long patch;

            string query;
            // One connection serves every query below, through this command or a fresh one while
            // a base reader is open. Parameters are cleared before each new query, so no value
            // carries over from the previous one.
            SqlCommand queryDB = new SqlCommand();
            queryDB.Connection = getSQLConnection();

            SqlDataReader dbRdr;
            SqlDataReader sqlReader2;

            bool islongpath = false;
            long pathid = 0;
            string origname;

            string file;
            string fileext;

            try
            {

                // Every read below comes from the single row the caller positioned the reader on,
                // before the reader is closed.
                dbID = sqlReader.GetInt32(sqlReader.GetOrdinal("ID"));
                // A non-null LongPathID marks an entry whose path is kept in LongPaths. The Patch
                // = 2 lookup then matches on this ID instead of on the file name.
                if (sqlReader.GetValue(sqlReader.GetOrdinal("LongPathID")) == System.DBNull.Value)
                    islongpath = false;
                else
                {
                    islongpath = true;
                    pathid = sqlReader.GetInt32(sqlReader.GetOrdinal("LongPathID"));
                }
                origname = sqlReader.GetString(sqlReader.GetOrdinal("OrigName"));
                file = sqlReader.GetString(sqlReader.GetOrdinal("File"));
                fileext = sqlReader.GetString(sqlReader.GetOrdinal("Extension"));

                dbsetnameID = sqlReader.GetInt32(sqlReader.GetOrdinal("SetNameID"));
                dbdatestamp = sqlReader.GetDateTime(sqlReader.GetOrdinal("DateStamp"));
                dbattributes =GarleVikUI.DecryptString(sqlReader.GetString(sqlReader.GetOrdinal("Attributes")));
                // A null StoreMethod counts as 0.
                if (sqlReader.GetValue(sqlReader.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                    storemethod = 0;
                else
                    storemethod = sqlReader.GetInt32(sqlReader.GetOrdinal("StoreMethod"));

                // Method 0 derives the stored name from Filename plus the extension; for example,
                // "report" and "txt" give "report.txt". Any other method uses the StoreName column
                // as it is.
                if (storemethod == 0)
                {
                    pstorename = sqlReader.GetString(sqlReader.GetOrdinal("Filename")) + "." + fileext;
                }
                else
                    pstorename = sqlReader.GetString(sqlReader.GetOrdinal("StoreName"));

                if (sqlReader.GetValue(sqlReader.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                    encryptmethod = 0;
                else
                    encryptmethod = sqlReader.GetInt32(sqlReader.GetOrdinal("EncryptMethod"));

                if (sqlReader.GetValue(sqlReader.GetOrdinal("SubFolder")) == System.DBNull.Value)
                    dbsubfolder = "";
                else
                    dbsubfolder = sqlReader.GetString(sqlReader.GetOrdinal("SubFolder"));

                if (sqlReader["OrigSize"] == null | sqlReader["OrigSize"] == System.DBNull.Value)
                    dborigsize = 0;
                else
                    dborigsize = Convert.ToDouble(sqlReader["OrigSize"]);

                if (sqlReader["PrepSize"] == null | sqlReader["PrepSize"] == System.DBNull.Value)
                    dbprepsize = 0;
                else
                    dbprepsize = Convert.ToDouble(sqlReader["PrepSize"]);

                // Patch selects the lookups below. 1 looks up this entry's own base patch, 2 looks
                // up a separate base entry first, and any other value, such as 0, skips both.
                if (sqlReader.GetValue(sqlReader.GetOrdinal("Patch")) == System.DBNull.Value)
                    patch = 0;
                else
                    patch = sqlReader.GetInt32(sqlReader.GetOrdinal("Patch"));

                if (sqlReader.GetValue(sqlReader.GetOrdinal("Plugin")) == System.DBNull.Value)
                    plugin = "";
                else
                    plugin = sqlReader.GetString(sqlReader.GetOrdinal("Plugin"));

                if (sqlReader.GetValue(sqlReader.GetOrdinal("FullPFolder")) == System.DBNull.Value)
                    fullpluginpath = "";
                else
                    fullpluginpath = sqlReader.GetString(sqlReader.GetOrdinal("FullPFolder"));

                // All columns of the caller's row have been copied into locals by this point, so
                // nothing below reads sqlReader again.
                sqlReader.Close();


                if (patch == 1)
                {
                    string orignameQueryEscapeQuote;

                    // Names longer than 255 characters are cut to their first 250, so a
                    // 300-character name is searched by its 250-character prefix. A name of
                    // exactly 255 is kept whole. Because the comparison is equality, only a stored
                    // name equal to that prefix matches.
                    if (origname.Length > 255)
                        orignameQueryEscapeQuote = origname.Substring(0, 250);
                    else
                        orignameQueryEscapeQuote = origname;

                    // Only the file name is passed as a parameter. The set ID is a number read
                    // from the reader and is concatenated into the text.
                    query = "SELECT * FROM [Patch] WHERE [FileName] = @FileName AND SetNameID = " + dbsetnameID + " AND PatchStatus = 0";
                    Manager.WriteLog("Query(1) - " + query);
                    queryDB.CommandText = query;
                    queryDB.Parameters.Clear();
                    queryDB.Parameters.AddWithValue("@FileName", orignameQueryEscapeQuote);
                    dbRdr = queryDB.ExecuteReader();

                    if (dbRdr.HasRows)
                    {
                        // Rows are scanned until one has a CatalogID equal to this entry's ID. For
                        // example, with ID 42 and rows whose CatalogID is 40 and then 42, the
                        // second row is used. If no row matches, basepatchpath stays null and the
                        // flag stays false.
                        while (dbRdr.Read())
                        {
                            if (dbID == dbRdr.GetInt32(dbRdr.GetOrdinal("CatalogID")))
                            {
                                basepatchpath = GarleVikUI.AppendBS(getPatchRefPath()) + dbRdr.GetString(dbRdr.GetOrdinal("BasePatchName"));
                                if (System.IO.File.Exists(basepatchpath))
                                {
                                    basepatchexists = true;
                                }
                                else
                                    basepatchexists = false;
                                break;
                            }
                            else
                                basepatchexists = false;

                        }
                    }
                    else
                        basepatchexists = false;

                    dbRdr.Close();

                }

                bool folderpatch = false;
                // These two values are passed to the constructor unchanged. No step below assigns
                // them.
                basepluginpath = "";
                if (patch == 2)
                {

                    // Every variant orders by DateStamp DESC, so the first row read is the newest
                    // Patch = 1 entry. With a plugin folder, the SubFolder LIKE test uses
                    // fullpluginpath as the pattern. Without one, only catalog entries with a
                    // lower ID than this one qualify.
                    if (fullpluginpath != "")
                    {
                        if (islongpath)
                            query = "SELECT * FROM Catalog WHERE LongPathID = " + pathid + " AND SetNameID = " + dbsetnameID + " AND SubFolder LIKE @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
                        else
                            query = "SELECT * FROM Catalog WHERE [Filename] = @FileName AND SetNameID = " + dbsetnameID + " AND SubFolder LIKE @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
                    }
                    else
                    {
                        if (islongpath)
                            query = "SELECT * FROM Catalog WHERE LongPathID = " + pathid + " AND SetNameID = " + dbsetnameID + " AND ID < " + dbID + " AND Patch = 1 ORDER BY DateStamp DESC";
                        else
                            query = "SELECT * FROM Catalog WHERE [Filename] = @FileName AND SetNameID = " + dbsetnameID + " AND ID < " + dbID + " AND Patch = 1 ORDER BY DateStamp DESC"; 
                    }

                    Manager.WriteLog("Query(2) - " + query);
                    queryDB.CommandText = query;
                    // Both parameters are supplied whichever query text was chosen. Parameters are
                    // cleared first so values from Query(1) do not remain.
                    queryDB.Parameters.Clear();
                    queryDB.Parameters.AddWithValue("@FileName", origname);
                    queryDB.Parameters.AddWithValue("@SubFolder", fullpluginpath);
                    dbRdr = queryDB.ExecuteReader();
                    // If the LIKE query finds nothing, a second attempt compares SubFolder for
                    // equality with FirstSlash applied to the plugin folder.
                    if (!dbRdr.HasRows)
                    {

                        queryDB.Parameters.Clear();
                        if (fullpluginpath != "")
                        {

                            string fullpluginpathQueryEscapeQuote;
                            fullpluginpathQueryEscapeQuote = FirstSlash(fullpluginpath);

                            if (islongpath)
                                query = "SELECT * FROM Catalog WHERE LongPathID = " + pathid + " AND SetNameID = " + dbsetnameID + " AND SubFolder = @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
                            else
                                query = "SELECT * FROM Catalog WHERE [Filename] = @FileName AND SetNameID = " + dbsetnameID + " AND SubFolder = @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";

                            queryDB.Parameters.AddWithValue("@FileName", origname);
                            queryDB.Parameters.AddWithValue("@SubFolder", fullpluginpathQueryEscapeQuote);
                        }
                        else
                        {
                            if (islongpath)
                                query = "SELECT * FROM Catalog WHERE LongPathID = " + pathid + " AND SetNameID = " + dbsetnameID + " AND ID < " + dbID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            else
                                query = "SELECT * FROM Catalog WHERE [Filename] = @FileName AND SetNameID = " + dbsetnameID + " AND ID < " + dbID + " AND Patch = 1 ORDER BY DateStamp DESC"; 

                            queryDB.Parameters.AddWithValue("@FileName", origname);
                        }
                        // The first reader must be closed before queryDB executes again. Its
                        // HasRows result has already been used to pick this branch.
                        dbRdr.Close();

                        Manager.WriteLog("Query(3) - " + query);
                        queryDB.CommandText = query;
                        dbRdr = queryDB.ExecuteReader();
                    }

                    // dbRdr stays open below, so later lookups run on a separate command.
                    queryDB = new SqlCommand(null, queryDB.Connection);

                    if (dbRdr.HasRows)
                    {
                        // Only this first row, the newest qualifying base entry, is used.
                        if (dbRdr.Read())//get to correct position
                        {
                            dbbpID = dbRdr.GetInt32(dbRdr.GetOrdinal("ID"));
                            
                            // A null Filename means the base entry's name lives in LongPaths, so
                            // it is fetched by LongpathID. If LongPaths has no matching row,
                            // dbfile stays null.
                            if (dbRdr.GetValue(dbRdr.GetOrdinal("Filename")) == System.DBNull.Value)
                            {
                                long dbbplongpathID;
                                dbbplongpathID = dbRdr.GetInt32(dbRdr.GetOrdinal("LongpathID"));

                                queryDB.CommandText= "SELECT * FROM LongPaths WHERE PathID = " + dbbplongpathID;
                                queryDB.Parameters.Clear();
                                Manager.WriteLog("Query(4) - " + queryDB.CommandText);
                                sqlReader2 = queryDB.ExecuteReader();

                                if (sqlReader2.Read())
                                {
                                    dbfile = sqlReader2.GetString(sqlReader2.GetOrdinal("LongPath"));
                                }

                                sqlReader2.Close();
                            }
                            else
                                dbfile = dbRdr.GetString(dbRdr.GetOrdinal("Filename"));

                            dbext = dbRdr.GetString(dbRdr.GetOrdinal("Extension"));
                            dbbpsetnameID = dbRdr.GetInt32(dbRdr.GetOrdinal("SetNameID"));
                            dbbpdatestamp = dbRdr.GetDateTime(dbRdr.GetOrdinal("DateStamp"));
                            dbbpattributes = GarleVikUI.DecryptString(dbRdr.GetString(dbRdr.GetOrdinal("Attributes")));
                            if (dbRdr.GetValue(dbRdr.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                                dbbpstoremethod = 0;
                            else
                                dbbpstoremethod = dbRdr.GetInt32(dbRdr.GetOrdinal("StoreMethod"));

                            // This applies the same naming rule as the current entry, using the
                            // current entry's fileext.
                            if (dbbpstoremethod == 0)
                            {
                                dbbpstorename = dbRdr.GetString(dbRdr.GetOrdinal("Filename")) + "." + fileext;
                            }
                            else
                                dbbpstorename = dbRdr.GetString(dbRdr.GetOrdinal("StoreName"));

                            if (dbRdr.GetValue(dbRdr.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                                dbbpencryptmethod = 0;
                            else
                                dbbpencryptmethod = dbRdr.GetInt32(dbRdr.GetOrdinal("EncryptMethod"));

                            if (dbRdr.GetValue(dbRdr.GetOrdinal("SubFolder")) == System.DBNull.Value)
                                dbbpsubfolder = "";
                            else
                                dbbpsubfolder = dbRdr.GetString(dbRdr.GetOrdinal("SubFolder"));

                            if (dbRdr["OrigSize"] == null | dbRdr["OrigSize"] == System.DBNull.Value)
                                dbbporigsize = 0;
                            else
                                dbbporigsize = Convert.ToDouble(dbRdr["OrigSize"]);

                            if (dbRdr["PrepSize"] == null | dbRdr["PrepSize"] == System.DBNull.Value)
                                dbbpprepsize = 0;
                            else
                                dbbpprepsize = Convert.ToDouble(dbRdr["PrepSize"]);
                            
                           
                            //query to get basepatch
                            string orignameQueryEscapeQuote;

                            // The base entry's name is truncated the same way as at the Patch = 1
                            // lookup: names over 255 characters are cut to 250.
                            if (dbfile.Length > 255)
                                orignameQueryEscapeQuote = dbfile.Substring(0, 250);
                            else
                                orignameQueryEscapeQuote = dbfile;
                            
                            // This search uses the current entry's set ID, dbsetnameID, and then
                            // picks the Patch row whose CatalogID equals the base entry's ID,
                            // dbbpID.
                            query = "SELECT * FROM Patch WHERE [FileName] = @FileName AND SetNameID = " + dbsetnameID + " AND PatchStatus = 0";
                            queryDB.CommandText = query;
                            queryDB.Parameters.Clear();
                            queryDB.Parameters.AddWithValue("@FileName", orignameQueryEscapeQuote);
                            Manager.WriteLog("Query(5) - " + queryDB.CommandText);
                            sqlReader2 = queryDB.ExecuteReader();
                            if (sqlReader2.HasRows)
                            {
                                while (sqlReader2.Read())
                                {
                                    if (dbbpID == sqlReader2.GetInt32(sqlReader2.GetOrdinal("CatalogID")))
                                    {
                                        basepatchpath = GarleVikUI.AppendBS(getPatchRefPath()) + sqlReader2.GetString(sqlReader2.GetOrdinal("BasePatchName"));
                                        if (System.IO.File.Exists(basepatchpath))
                                        {
                                            basepatchexists = true;
                                        }
                                        else
                                            basepatchexists = false;
                                        break;
                                    }
                                    else
                                        basepatchexists = false;

                                }
                            }
                            else
                                basepatchexists = false;

                            sqlReader2.Close();
                        }
                    }
                    else
                    {
                        // With no base catalog entry found, the Patch table is searched by this
                        // entry's own name, and the first returned row is used without comparing
                        // CatalogID.
                        string orignameQueryEscapeQuote;

                        if (origname.Length > 255)
                            orignameQueryEscapeQuote = origname.Substring(0, 250);
                        else
                            orignameQueryEscapeQuote = origname;

                        query = "SELECT * FROM Patch WHERE [FileName] = @FileName AND SetNameID = " + dbsetnameID + " AND PatchStatus = 0";
                        queryDB.CommandText = query;
                        queryDB.Parameters.Clear();
                        queryDB.Parameters.AddWithValue("@FileName", orignameQueryEscapeQuote);
                        Manager.WriteLog("Query(6) - " + queryDB.CommandText);
                        sqlReader2 = queryDB.ExecuteReader();
                        if (sqlReader2.HasRows)
                        {
                            if (sqlReader2.Read())
                            {
                                basepatchpath = GarleVikUI.AppendBS(getPatchRefPath()) + sqlReader2.GetString(sqlReader2.GetOrdinal("BasePatchName"));
                                if (System.IO.File.Exists(basepatchpath))
                                {
                                    basepatchexists = true;
                                }
                                else
                                    basepatchexists = false;
                            }
                            else
                                basepatchexists = false;
                        }
                        else
                            basepatchexists = false;

                        sqlReader2.Close();
                    }
                    // Closes the base-entry reader that was kept open while the LongPaths and
                    // Patch lookups ran on the separate command.
                    dbRdr.Close();
                }

                //if this a plugin get any related information if not open
                if (plugin == "Active Directory")
                {
                    
                    string comp = System.Environment.MachineName;
                    if (GarleVikUI.hasActDir(comp))
                    {
                        System.Windows.Forms.MessageBox.Show("Active Directory is Online, please restart the System in Safe Mode: Directory Services Repair Mode to restore Active Directory");
                        return null;
                    }
                }
                else if (plugin == "SQL Server")
                {
                    // Reads the set's row, decrypting the user and password columns when they are
                    // not null.
                    query = "SELECT * FROM SetNames WHERE ID = " + dbsetnameID;
                    queryDB.CommandText = query;
                    queryDB.Parameters.Clear();
                    Manager.WriteLog("Query(7) - " + queryDB.CommandText);
                    dbRdr = queryDB.ExecuteReader();

                    if (dbRdr.HasRows)
                    {
                        if (dbRdr.Read())
                        {
                            string sqlserver;
                            string sqluser;
                            string sqlpass;

                            if (dbRdr.GetValue(dbRdr.GetOrdinal("SQLInstance")) != System.DBNull.Value)
                                sqlserver = dbRdr.GetString(dbRdr.GetOrdinal("SQLInstance"));

                            if (dbRdr.GetValue(dbRdr.GetOrdinal("SQLUser")) != System.DBNull.Value)
                                sqluser = GarleVikUI.DecryptString(dbRdr.GetString(dbRdr.GetOrdinal("SQLUser")));

                            if (dbRdr.GetValue(dbRdr.GetOrdinal("SQLPass")) != System.DBNull.Value)
                                sqlpass = GarleVikUI.DecryptString(dbRdr.GetString(dbRdr.GetOrdinal("SQLPass")));
                                
                        }
                    }
                    dbRdr.Close();

                }

                // The object is built from the current row's values, with origname passed in two
                // argument positions.
                cRestore restore = new cRestore(dbID, origname, fileext, dbsubfolder, dbsetnameID, dbdatestamp, dbattributes, origname, storemethod, pstorename, encryptmethod, plugin, file, dborigsize, dbprepsize, patch, basepluginpath, folderpatch, basepatchpath, 0);


                // Patch = 2 entries get the full base-entry details together with the existence
                // flag. Patch = 1 entries get only the flag, because their base patch path was
                // already passed to the constructor.
                if (patch == 2)
                    restore.AddBaseInfo(dbbpID, dbfile, dbext, dbbpsubfolder, dbbpsetnameID, dbbpdatestamp, dbbpattributes, dbfile, dbbpstoremethod, dbbpstorename, dbbpencryptmethod, dbbporigsize, dbbpprepsize, basepatchexists);
                else if (patch == 1)
                    restore.bBaseExists = basepatchexists;

                return restore;
            }

            catch (Exception ex)
            {
                // Any exception from the reads, queries or file checks above, such as a missing
                // column or a failed query, is shown to the user. The method then returns a
                // default cRestore rather than null.
                MessageBox.Show("ERROR in retriving file information from the catalog, Error Information: " + ex.Message);
                return new cRestore();
            }

        }
	}
}
