/*
 * Builds a cRestore record for one catalog entry, taken from the row the caller's OleDbDataReader
 * is on. It first reads that row's fields, turning DBNull into 0 or an empty string, and closes
 * the reader. For patched entries it then runs more queries through one shared OleDbCommand. Patch
 * = 1 checks the Patch table for this file's base patch file. Patch = 2 finds the newest matching
 * catalog entry marked Patch = 1 as its base, reads that entry's fields and checks the base's
 * patch file on disk. Plugin checks follow, then the record is built; errors end in a message box
 * and a default cRestore.
 */
using System;

using Restore.UIControls;

//Dart PowerTCP FTP DLL
using System.Windows.Forms;
using System.Data;
using System.IO;
using System.Data.OleDb;
//Database Tables of connects to the SQL Databases

namespace CalbeZo
{
    public partial class calbeZo : System.Windows.Forms.Form
    {
        /// <summary>
        /// Reads its values from the row the reader is already on and never calls Read, so the
        /// caller must have advanced the reader first. Returns a filled cRestore, null when the
        /// Active Directory check stops the restore, or a default cRestore on any exception.
        /// </summary>
        cRestore PopulateRestore(OleDbDataReader oleReader)
        {
            Manager.WriteLog("CALLING PopulateRestore(oleReader)...");
            string sOrigName = null;
            string sExtension;
            long iCatalogID, iSetNameID;
            DateTime DateStamp;
            string Attributes;
            int iStoreMethod;
            string StoreName;
            int iEncyrptMethod;
            string SubFolder;
            double OrigSize, PrepSize;
            string sPlugin, sFullPFolder;
            string sFile;

            string sExactSubFolder, sSubFolder__2;
            string PatchName = null;
            string strBaseFileName = null;
            // The base-entry values start at zero or null so they can still go to AddBaseInfo when
            // a Patch = 2 entry finds no base row. In that case the base ID is 0 and the base name
            // is null.
            long iBaseCatalogID = 0;
            long iPatchType = 0, iBaseSetNameID = 0;
            DateTime dtBaseDateStamp;
            dtBaseDateStamp = default(System.DateTime);
            string strBaseAttributes = null;
            int iBaseStoreMethod = 0;
            string sBaseStoreName = null;
            int iBaseEncryptMethod = 0;
            string strBaseSubFolder = null;
            double dBaseOrigSize = 0;
            double dBasePrepSize = 0;
            string sBaseExtension = null;
            string strEncryptedAttributes;
            string strMachineName;
            string strQry;

            long iLongPathID;

            bool bBaseFileExists = false;

            //Long Paths Version 2.6.12 this is the computed PathID from the LongPaths Database for the LongPath in question.
            bool _LongPathOn;
            // Stays 0 when the catalog row has no LongPathID, and that 0 is what the cRestore
            // constructor receives.
            long _LongPathID = 0;


            //Database Tables of connects to the SQL Databases
            OleDbCommand cmdTables = new OleDbCommand();
            // One command serves every later query. Its Parameters and CommandText are replaced
            // before each run, and the connection is opened only when it is not already open.
            cmdTables.Connection = getConnection();

            OleDbDataReader oleRead, oleRead_Version;

            cRestore cRestoreTmp;

            try
            {
                // GetInt32 reads the ID as a 32-bit value, which is widened into the long
                // iCatalogID.
                iCatalogID = oleReader.GetInt32(oleReader.GetOrdinal("ID"));
                //  Version 2.5.11 New inteligence to know if the field is a LongPaths that delivers a true or false flag and the ID as well for any future use.
                if (oleReader.GetValue(oleReader.GetOrdinal("LongPathID")) == DBNull.Value)
                {
                    _LongPathOn = false;
                }
                else
                {
                    _LongPathOn = true;
                    // A non-null LongPathID makes the Patch = 2 base lookups below match on
                    // LongPathID instead of on the file name.
                    _LongPathID = oleReader.GetInt32(oleReader.GetOrdinal("LongPathID"));
                }

                sOrigName = oleReader.GetString(oleReader.GetOrdinal("OrigName"));

                sFile = oleReader.GetString(oleReader.GetOrdinal("File"));

                sExtension = oleReader.GetString(oleReader.GetOrdinal("Extension"));
                iSetNameID = oleReader.GetInt32(oleReader.GetOrdinal("SetNameID"));
                DateStamp = oleReader.GetDateTime(oleReader.GetOrdinal("DateStamp"));
                // Attributes are stored encrypted in the catalog and are decrypted here before
                // being handed to cRestore.
                Attributes = GarleVikUI.DecryptString(oleReader.GetString(oleReader.GetOrdinal("Attributes")));

                // The nullable number columns below default to 0 and the nullable text columns to
                // an empty string, so a DBNull never reaches GetInt32 or GetString.
                if (oleReader.GetValue(oleReader.GetOrdinal("StoreMethod")) == DBNull.Value)
                {
                    iStoreMethod = 0;
                }
                else
                {
                    iStoreMethod = oleReader.GetInt32(oleReader.GetOrdinal("StoreMethod"));
                }

                if (iStoreMethod == 0)
                {
                    // StoreMethod 0 builds the stored name from the Filename column plus the
                    // extension, so Filename "report" with Extension "txt" gives "report.txt". Any
                    // other method takes the StoreName column as it is.
                    StoreName = oleReader.GetString(oleReader.GetOrdinal("Filename")) + "." + sExtension;
                }
                else
                {
                    StoreName = oleReader.GetString(oleReader.GetOrdinal("StoreName"));
                }

                if (oleReader.GetValue(oleReader.GetOrdinal("EncryptMethod")) == DBNull.Value)
                {
                    iEncyrptMethod = 0;
                }
                else
                {
                    iEncyrptMethod = oleReader.GetInt32(oleReader.GetOrdinal("EncryptMethod"));
                }

                if (oleReader.GetValue(oleReader.GetOrdinal("SubFolder")) == DBNull.Value)
                {
                    SubFolder = "";
                }
                else
                {
                    SubFolder = oleReader.GetString(oleReader.GetOrdinal("SubFolder"));
                }

                if (oleReader["OrigSize"] == null)
                {
                    OrigSize = 0;
                }
                else if (oleReader["OrigSize"] == DBNull.Value)
                {
                    OrigSize = 0;
                }
                else
                {
                    OrigSize = Convert.ToDouble(oleReader["OrigSize"]);
                }

                if (oleReader["PrepSize"] == null)
                {
                    PrepSize = 0;
                }
                else if (oleReader["PrepSize"] == DBNull.Value)
                {
                    PrepSize = 0;
                }
                else
                {
                    PrepSize = Convert.ToDouble(oleReader["PrepSize"]);
                }

                // Patch decides the extra work below: 1 checks for this file's base patch file, 2
                // looks up a base catalog entry, and any other value, including the default 0,
                // skips both.
                if (oleReader.GetValue(oleReader.GetOrdinal("Patch")) == DBNull.Value)
                {
                    iPatchType = 0;
                }
                else
                {
                    iPatchType = oleReader.GetInt32(oleReader.GetOrdinal("Patch"));
                }

                if (oleReader.GetValue(oleReader.GetOrdinal("Plugin")) == DBNull.Value)
                {
                    sPlugin = "";
                }
                else
                {
                    sPlugin = oleReader.GetString(oleReader.GetOrdinal("Plugin"));
                }

                // Whether sFullPFolder is empty chooses between the SubFolder-based and the
                // ID-based base lookups for Patch = 2.
                if (oleReader.GetValue(oleReader.GetOrdinal("FullPFolder")) == DBNull.Value)
                {
                    sFullPFolder = "";
                }
                else
                {
                    sFullPFolder = oleReader.GetString(oleReader.GetOrdinal("FullPFolder"));
                }


                // The caller's reader is closed once every field has been read, so the caller
                // cannot read further rows from it after this method returns.
                oleReader.Close();

                if (iPatchType == 1)
                {
                    //patch file name can never exceed 250 characters...
                    string PatchFileName;
                    // Names longer than 255 characters are cut to their first 250. A 300-character
                    // name becomes 250 characters, while a 252-character name passes whole.
                    if (sOrigName.Length > 255)
                    {
                        PatchFileName = sOrigName.Substring(0, 250);
                    }
                    else
                    {
                        PatchFileName = sOrigName;
                    }

                    // OleDb binds ? placeholders by position, not by name, so the single parameter
                    // added below fills FileName. SetNameID is written into the text as a number,
                    // and PatchStatus = 0 limits the search to rows with that status.
                    string str = "SELECT * FROM Patch WHERE FileName = ? AND SetNameID = " + iSetNameID + " AND PatchStatus = 0";

                    // Clear drops parameters left on the shared command by any earlier query
                    // before this one is added.
                    cmdTables.Parameters.Clear();
                    cmdTables.Parameters.AddWithValue("@FileName", PatchFileName);
                    cmdTables.CommandText = str;
                    Manager.WriteLog("QUERY 1 - " + cmdTables.CommandText);
                    if (cmdTables.Connection.State != ConnectionState.Open)
                        cmdTables.Connection.Open();
                    oleRead = cmdTables.ExecuteReader();
                    if (oleRead.HasRows)
                    {
                        while (oleRead.Read())
                        {
                            // Only the patch row whose CatalogID equals this entry's ID yields a
                            // patch file, and the loop stops at that row; rows for other entries
                            // with the same name yield none.
                            if (iCatalogID == oleRead.GetInt32(oleRead.GetOrdinal("CatalogID")))
                            { // The ID of the file is the one to restore otherwise a patch does not need to be done on this file
                                // PatchName keeps this path even when the file is missing, so
                                // cRestore receives the name whether or not bBaseFileExists is
                                // true.
                                PatchName = GarleVikUI.AppendBS(getPatchRefPath()) + oleRead.GetString(oleRead.GetOrdinal("BasePatchName"));
                                // File.Exists sets bBaseFileExists, which later becomes
                                // cRestoreTmp.bBaseExists for Patch = 1.
                                if (File.Exists(PatchName) == true)
                                {
                                    bBaseFileExists = true;
                                }
                                else
                                { // Patch file does not exist, So it should download the whole file anyways...
                                    bBaseFileExists = false;
                                }
                                // The break keeps later non-matching rows from setting
                                // bBaseFileExists back to false.
                                break;
                            }
                            else
                            {
                                bBaseFileExists = false;
                            }
                        }
                    }
                    else
                    {
                        bBaseFileExists = false;
                    }

                    oleRead.Close();
                }
                bool isLLCatalogFullPath = false;
                sSubFolder__2 = "";
                // For Patch = 2 the base is the newest catalog entry of the same set marked Patch
                // = 1. The queries sort by DateStamp descending, and only the first row is read.
                if (iPatchType == 2)
                {
                    // based on full P as we need to find the new Base file
                    if (sFullPFolder != "")
                    {
                        if (_LongPathOn == true)
                        {
                            // The SubFolder value is bound without added wildcards. LIKE therefore
                            // compares the stored SubFolder against sFullPFolder as a pattern, and
                            // any % or _ inside it act as wildcards.
                            strQry = "SELECT * FROM Catalog WHERE LongPathID = " + _LongPathID + " AND SetNameID = " + iSetNameID + " AND SubFolder LIKE ? AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            strQry = "SELECT * FROM Catalog WHERE Filename = ? AND SetNameID = " + iSetNameID + " AND SubFolder LIKE ? AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }
                    else
                    {
                        if (_LongPathOn == true)
                        {
                            // Without a FullPFolder, ID < iCatalogID limits the base search to
                            // entries with a lower catalog ID than the one being restored.
                            strQry = "SELECT * FROM Catalog WHERE LongPathID = " + _LongPathID + " AND SetNameID = " + iSetNameID + " AND ID < " + iCatalogID + " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                        else
                        {
                            strQry = "SELECT * FROM Catalog WHERE Filename = ? AND SetNameID = " + iSetNameID + " AND ID < " + iCatalogID + " AND Patch = 1 ORDER BY DateStamp DESC";
                        }
                    }
                    // With OleDb the order of parameters must follow the ? placeholders. Filename
                    // is added first because its ? comes first in the text. With long paths on
                    // there is no Filename placeholder, so only SubFolder is added, if present.
                    // For example, long paths on and an empty FullPFolder leave the command with
                    // no parameters.
                    cmdTables.Parameters.Clear();
                    if (_LongPathOn == false) cmdTables.Parameters.AddWithValue("@Filename", sOrigName);
                    if (sFullPFolder != "") cmdTables.Parameters.AddWithValue("@SubFolder", sFullPFolder);
                    cmdTables.CommandText = strQry;
                    Manager.WriteLog("QUERY 2 - " + cmdTables.CommandText);

                    if (cmdTables.Connection.State != ConnectionState.Open) cmdTables.Connection.Open();
                    oleRead = cmdTables.ExecuteReader();

                    // When the first lookup finds no base, the query is rebuilt so that SubFolder
                    // is compared exactly with what FirstSlash returns for sFullPFolder. The open
                    // reader is closed before the command runs again.
                    if (oleRead.HasRows == false)
                    {
                        sExactSubFolder = "";
                        if (sFullPFolder != "")
                        {
                            // in case there is no match lets try the filename
                            sExactSubFolder = FirstSlash(sFullPFolder);
                            if (_LongPathOn == true)
                            {
                                strQry = "SELECT * FROM Catalog WHERE LongPathID = " + _LongPathID + " AND SetNameID = " + iSetNameID + " AND SubFolder = ? AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                strQry = "SELECT * FROM Catalog WHERE Filename = ? AND SetNameID = " + iSetNameID + " AND SubFolder = ? AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                        }
                        else
                        {
                            if (_LongPathOn == true)
                            {
                                strQry = "SELECT * FROM Catalog WHERE LongPathID = " + _LongPathID + " AND SetNameID = " + iSetNameID + " AND ID < " + iCatalogID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                            else
                            {
                                strQry = "SELECT * FROM Catalog WHERE Filename = ? AND SetNameID = " + iSetNameID + " AND ID < " + iCatalogID + " AND Patch = 1 ORDER BY DateStamp DESC";
                            }
                        }
                        oleRead.Close();

                        cmdTables.Parameters.Clear();
                        if (_LongPathOn == false) cmdTables.Parameters.AddWithValue("@Filename", sOrigName);
                        // The fallback binds sExactSubFolder rather than sFullPFolder. When
                        // sFullPFolder is empty, the rebuilt query and its parameters are the same
                        // as in the first attempt.
                        if (sFullPFolder != "") cmdTables.Parameters.AddWithValue("@SubFolder", sExactSubFolder);
                        cmdTables.CommandText = strQry;
                        Manager.WriteLog("QUERY 3 - " + cmdTables.CommandText);
                        if (cmdTables.Connection.State != ConnectionState.Open) cmdTables.Connection.Open();
                        oleRead = cmdTables.ExecuteReader();
                    }
                    if (oleRead.HasRows == true)
                    {
                        // Only the first row, the newest by DateStamp, becomes the base; older
                        // matches are ignored.
                        if (oleRead.Read())
                        {
                            iBaseCatalogID = oleRead.GetInt32(oleRead.GetOrdinal("ID"));
                            //  Version 2.5.11 - Long Paths Adjustments
                            if (oleRead.GetValue(oleRead.GetOrdinal("Filename")) == System.DBNull.Value)
                            {
                                // A null Filename marks a long-path entry, whose name is fetched
                                // from the LongPaths table by its LongpathID. If no LongPaths row
                                // matches, strBaseFileName stays null.
                                iLongPathID = oleRead.GetInt32(oleRead.GetOrdinal("LongpathID"));

                                cmdTables.Parameters.Clear();
                                cmdTables.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + iLongPathID;
                                Manager.WriteLog("QUERY 4 - " + cmdTables.CommandText);
                                if (cmdTables.Connection.State != ConnectionState.Open) cmdTables.Connection.Open();
                                // oleRead stays open on the base row during this lookup, and its
                                // remaining fields are read after it, so the lookup runs on a copy
                                // of the command.
                                oleRead_Version = cmdTables.Clone().ExecuteReader();

                                if (oleRead_Version.Read() == true)
                                {
                                    strBaseFileName = oleRead_Version.GetString(oleRead_Version.GetOrdinal("LongPath"));
                                }

                                oleRead_Version.Close();
                            }
                            else
                            {
                                // For an ordinary entry the base name is its Filename column.
                                strBaseFileName = oleRead.GetString(oleRead.GetOrdinal("Filename"));
                            }

                            // The base entry's extension is kept in sBaseExtension and passed to
                            // AddBaseInfo as that entry's extension.
                            sBaseExtension = oleRead.GetString(oleRead.GetOrdinal("Extension"));
                            iBaseSetNameID = oleRead.GetInt32(oleRead.GetOrdinal("SetNameID"));
                            dtBaseDateStamp = oleRead.GetDateTime(oleRead.GetOrdinal("DateStamp"));
                            strEncryptedAttributes = oleRead.GetString(oleRead.GetOrdinal("Attributes"));
                            // As with the restored entry, the base attributes are decrypted before
                            // use.
                            strBaseAttributes = GarleVikUI.DecryptString(strEncryptedAttributes);
                            if (oleRead.GetValue(oleRead.GetOrdinal("StoreMethod")) == DBNull.Value)
                            {
                                iBaseStoreMethod = 0;
                            }
                            else
                            {
                                iBaseStoreMethod = oleRead.GetInt32(oleRead.GetOrdinal("StoreMethod"));
                            }

                            if (iBaseStoreMethod == 0)
                            {
                                sBaseStoreName = oleRead.GetString(oleRead.GetOrdinal("Filename")) + "." + sExtension;
                            }
                            else
                            {
                                sBaseStoreName = oleRead.GetString(oleRead.GetOrdinal("StoreName"));
                            }

                            if (oleRead.GetValue(oleRead.GetOrdinal("EncryptMethod")) == DBNull.Value)
                            {
                                iBaseEncryptMethod = 0;
                            }
                            else
                            {
                                iBaseEncryptMethod = oleRead.GetInt32(oleRead.GetOrdinal("EncryptMethod"));
                            }

                            if (oleRead.GetValue(oleRead.GetOrdinal("SubFolder")) == DBNull.Value)
                            {
                                strBaseSubFolder = "";
                            }
                            else
                            {
                                strBaseSubFolder = oleRead.GetString(oleRead.GetOrdinal("SubFolder"));
                            }

                            // The base sizes use the same null and DBNull handling as the restored
                            // entry's sizes.
                            if (oleRead["OrigSize"] == null)
                            {
                                dBaseOrigSize = 0;
                            }
                            else if (oleRead["OrigSize"] == DBNull.Value)
                            {
                                dBaseOrigSize = 0;
                            }
                            else
                            {
                                dBaseOrigSize = Convert.ToDouble(oleRead["OrigSize"]);
                            }

                            if (oleRead["PrepSize"] == null)
                            {
                                dBasePrepSize = 0;
                            }
                            else if (oleRead["PrepSize"] == DBNull.Value)
                            {
                                dBasePrepSize = 0;
                            }
                            else
                            {
                                dBasePrepSize = Convert.ToDouble(oleRead["PrepSize"]);
                            }

                            //make sure the patch name wont have a path longer than 255 - must be same as the patch processing (cCatalog.SaveFilesPatches)
                            //patch file name can never exceed 250 characters...
                            string PatchFileName;
                            // The base name gets the same length cut as in the Patch = 1 branch
                            // before it is used to search the Patch table.
                            if (strBaseFileName.Length > 255)
                            {
                                PatchFileName = strBaseFileName.Substring(0, 250);
                            }
                            else
                            {
                                PatchFileName = strBaseFileName;
                            }

                            string str = "SELECT * FROM Patch WHERE FileName = ? AND SetNameID = " + iSetNameID + " AND PatchStatus = 0";

                            // Every base field has been read by now, so oleRead can be closed
                            // before cmdTables is reused for the Patch lookup.
                            oleRead.Close();
                            cmdTables.Parameters.Clear();
                            cmdTables.Parameters.AddWithValue("@FileName", PatchFileName);
                            cmdTables.CommandText = str;
                            Manager.WriteLog("QUERY 5 - " + cmdTables.CommandText);
                            if (cmdTables.Connection.State != ConnectionState.Open) cmdTables.Connection.Open();
                            oleRead_Version = cmdTables.ExecuteReader();
                            if (oleRead_Version.HasRows == true)
                            {
                                while (oleRead_Version.Read())
                                {
                                    // The match here is against iBaseCatalogID, the catalog ID of the
                                    // base entry found above, not the ID of the file being
                                    // restored.
                                    if (iBaseCatalogID == oleRead_Version.GetInt32(oleRead_Version.GetOrdinal("CatalogID")))
                                    { // The ID of the file is the one to restore otherwise a patch does not need to be done on this file
                                        PatchName = GarleVikUI.AppendBS(getPatchRefPath()) + oleRead_Version.GetString(oleRead_Version.GetOrdinal("BasePatchName"));
                                        if (File.Exists(PatchName) == true)
                                        {
                                            bBaseFileExists = true;
                                        }
                                        else
                                        { // Patch file does not exist, So it should download the whole file anyways...
                                            bBaseFileExists = false;
                                        }
                                        // As in the Patch = 1 loop, the break keeps later rows
                                        // from clearing the flag once the base's row is found.
                                        break;
                                    }
                                    else
                                    {
                                        bBaseFileExists = false;
                                    }
                                }
                            }
                            else
                            {
                                bBaseFileExists = false;
                            }

                            oleRead_Version.Close();
                        }
                    } // oleRead.HasRows (end if)
                    else
                    { // Actual file was the only file in the chain - no change
                        // This branch runs when neither base query found a row, so the Patch table
                        // is searched by the restored file's own name instead.
                        string PatchFileName;
                        if (sOrigName.Length > 255)
                        {
                            PatchFileName = sOrigName.Substring(0, 250);
                        }
                        else
                        {
                            PatchFileName = sOrigName;
                        }
                        string str = "SELECT * FROM Patch WHERE FileName = ? AND SetNameID = " + iSetNameID + " AND PatchStatus = 0";

                        oleRead.Close();
                        cmdTables.Parameters.Clear();
                        cmdTables.Parameters.AddWithValue("@FileName", PatchFileName);
                        cmdTables.CommandText = str;
                        Manager.WriteLog("QUERY 6 - " + cmdTables.CommandText);
                        if (cmdTables.Connection.State != ConnectionState.Open) cmdTables.Connection.Open();
                        oleRead_Version = cmdTables.ExecuteReader();

                        if (oleRead_Version.HasRows == true)
                        {
                            // Unlike the matching loops above, this takes the first Patch row for
                            // the name without comparing its CatalogID.
                            if (oleRead_Version.Read() == true)
                            {
                                PatchName = GarleVikUI.AppendBS(getPatchRefPath()) + oleRead_Version.GetString(oleRead_Version.GetOrdinal("BasePatchName"));
                                if (File.Exists(PatchName) == true)
                                {
                                    bBaseFileExists = true;
                                }
                                else
                                { // Patch file does not exist, So it should download the whole file anyways...
                                    bBaseFileExists = false;
                                }
                            }
                            else
                            {
                                bBaseFileExists = false;
                            }
                        }
                        else
                        {
                            bBaseFileExists = false;
                        }

                        oleRead_Version.Close();
                    }

                    oleRead.Close();
                }

                // Plugin values are compared as exact strings, so any other plugin name, or an
                // empty one, skips both checks.
                if (sPlugin == "Active Directory")
                {
                    strMachineName = Environment.MachineName;
                    // hasActDir is asked about the local machine name. A true result stops the
                    // restore with a message and a null return, before any cRestore is built.
                    if (GarleVikUI.hasActDir(strMachineName) == true)
                    {
                        MessageBox.Show("Active Directory is Online, please restart the System in Safe Mode: Directory Services Repair Mode to restore Active Directory");
                        return null;
                    }
                }
                else if (sPlugin == "SQL Server")
                {
                    // The set ID is written into the query text, so no parameter is bound. Clear
                    // still runs to drop the FileName or SubFolder parameters left by earlier
                    // queries.
                    strQry = "SELECT * FROM SetNames WHERE ID = " + iSetNameID;
                    cmdTables.Parameters.Clear();
                    cmdTables.CommandText = strQry;
                    Manager.WriteLog("QUERY 7 - " + cmdTables.CommandText);
                    if (cmdTables.Connection.State != ConnectionState.Open) cmdTables.Connection.Open();
                    oleRead_Version = cmdTables.ExecuteReader();

                    // Only the first SetNames row is read, and each column is read only when it is
                    // not DBNull, so a missing instance, user or password is skipped.
                    if (oleRead_Version.HasRows == true && oleRead_Version.Read() == true)
                    {
                        if (oleRead_Version.GetValue(oleRead_Version.GetOrdinal("SQLInstance")) != DBNull.Value)
                        {
                            oleRead_Version.GetString(oleRead_Version.GetOrdinal("SQLInstance"));
                        }

                        if (oleRead_Version.GetValue(oleRead_Version.GetOrdinal("SQLUser")) != DBNull.Value)
                        {
                            GarleVikUI.DecryptString(oleRead_Version.GetString(oleRead_Version.GetOrdinal("SQLUser")));
                        }

                        if (oleRead_Version.GetValue(oleRead_Version.GetOrdinal("SQLPass")) != DBNull.Value)
                        {
                            GarleVikUI.DecryptString(oleRead_Version.GetString(oleRead_Version.GetOrdinal("SQLPass")));
                        }
                    }

                    oleRead_Version.Close();
                }

                //  Get the Catalog Information...
                cRestoreTmp = new cRestore(iCatalogID, sOrigName, sExtension, SubFolder, iSetNameID, DateStamp,
                                            Attributes, sOrigName, iStoreMethod, StoreName, iEncyrptMethod,
                                            sPlugin, sFile, OrigSize, PrepSize, iPatchType, sSubFolder__2,
                                            isLLCatalogFullPath, PatchName, _LongPathID);

                //  Build the additional File Restore Information
                if (iPatchType == 2)
                {
                    // Base details are attached only for Patch = 2. bBaseFileExists tells whether the
                    // base patch file exists under the patch reference folder.
                    cRestoreTmp.AddBaseInfo(iBaseCatalogID, strBaseFileName, sBaseExtension, strBaseSubFolder, iBaseSetNameID, dtBaseDateStamp,
                                            strBaseAttributes, strBaseFileName, iBaseStoreMethod, sBaseStoreName, iBaseEncryptMethod,
                                            dBaseOrigSize, dBasePrepSize, bBaseFileExists);
                }
                else if (iPatchType == 1)
                { // Bares Metal use Special Flag...
                    // For Patch = 1 no base details are attached; only the flag from the Patch
                    // table check is set.
                    cRestoreTmp.bBaseExists = bBaseFileExists;
                }

                return cRestoreTmp;
            }
            catch (Exception exproc)
            {
                // Any exception from the reads, queries or decryption ends up here. This includes
                // a column missing from a reader, which GetOrdinal reports by throwing.
                MessageBox.Show("Error in retriving file information from the catalog, Error Information: " + exproc.Message);
                // The caller gets a default-constructed cRestore rather than null, so a null
                // return only comes from the Active Directory stop.
                return new cRestore();
            }
        }

    }
}
