/*
 * Loads the catalog rows that match a search into the restore browser's item list, and writes each
 * file's check state back to the Catalog table. The search handler first reads the culture from
 * the registry to choose status texts. It then makes sure an OleDb or SqlClient connection is
 * open, according to Manager.DBType, and runs RestoreQuery or RestoreQuery_SQL. Each row becomes a
 * cRestore object, which is filed under a group name through GarleVikUI.DelegateAddItem while a
 * running count updates the status line; SearchFinishedDelegate ends a successful load. Locals
 * such as sVMFile, sPatchPath and objvmPath carry state from one row to the next, and Manager's
 * static fields plus the form's connection fields carry state across calls. The check handler runs
 * a single UPDATE for a checked file, or calls ResetMarkedFile for an unchecked one.
 */
using System;
using System.Collections;
using System.IO;
using System.Windows.Forms;
using Restore.UIControls;
using System.Data.OleDb;
using System.Data.SqlClient;

namespace CalbeZo
{
    public partial class calbeZo : Form
    {
        #region Private Functions

        /// <summary>
        /// Runs when the browser control raises a search. Every filter it needs comes from e: the
        /// backup set, the latest flag, the search string, the date range, the all-date flag, the
        /// search date and the location. These go unchanged to the query method for the active
        /// database type. The reader that comes back is either walked row by row or, when
        /// Manager.RestoreAll is set, handed whole to the bulk methods. Nothing is returned;
        /// results reach the UI only through GarleVikUI calls.
        /// </summary>
        private void GarleVikUI_SearchStarted(object sender, SelectInfoEventArgs e)
        {
            Manager.WriteLog("CALLING GarleVikUI_SearchStarted()...");
            // Only one of these two readers is assigned in a given call, chosen by the
            // Manager.DBType branch that runs.
            OleDbDataReader rd;
            SqlDataReader rdSQL;
            // Becomes true when e.BackupSet is empty. In that case searchID stays 0 and the query
            // is told to span every backup set.
            bool AllBkpSet = false;
            long ID;
            string PlugIn = "";
            string GroupName = "";
            string sFileName = "";
            long nFileID = 0;
            DateTime DateStamp;
            cRestore objFile = null;
            string sOrigName;
            string sShortPath;
            long SetNameID;
            DateTime FileDate;
            string sAttrs;
            int StoreMethod;
            string sStoreName;
            int EncryptMethod;
            string sPlugIn;
            string sFile;
            double OrigSize;
            double PrepSize;
            string sSubFolder;
            string sExt;
            // Both are reset for every row from the LPathID column and then copied onto that row's
            // cRestore object.
            bool bPathID = false;
            long LPathID = 0;
            string sFFolder = null;
            string FullPFolder = null;
            Int64 nPatch;           
            string sVMFileName = null;
            bool bExists = false;
            // Stays 0 unless a backup set name was given. Several listing rules further down
            // compare it with zero to decide whether a row appears.
            long searchID = 0;
            string sPatch = null;
            string sPatchName = null;
            string sDepFolder = null;
            bool bPatchExists = false;
            // Declared outside the row loop, so its value carries over from one row to the next
            // unless the PatchName handling or a set-name block reassigns it.
            string sPatchPath = null;

            // The Culture value must be present: GetValue returns null when it is absent, and
            // ToString on null throws here, outside any try block.
            Microsoft.Win32.RegistryKey baseRegistryKey = Microsoft.Win32.Registry.LocalMachine;
            Microsoft.Win32.RegistryKey clientSubKey = baseRegistryKey.OpenSubKey(REG_CLIENT_SETTINGS);
            gCulture = clientSubKey.GetValue("Culture").ToString();

            // If the culture is exactly "English US", bLoadCustom is not touched here and keeps
            // whatever value it already held from earlier use of the form.
            if (gCulture != null && gCulture != "English US")
            {
                // GetLangFilePath turns the culture name into a file path. Custom text is used
                // only when that file actually exists on disk.
                langfile = GetLangFilePath(gCulture);

                if (langfile != null && File.Exists(langfile))
                {
                    bLoadCustom = true;

                }
                else
                {
                    bLoadCustom = false;
                }
            }

            if (bLoadCustom)
            {
                // The last argument to GetIniFileString is the same English literal that the else
                // branch uses, so both branches pass identical default text.
                sMsg1 = GetIniFileString(langfile, "restore", "MsgLoading", "Loading Please Wait ...");
            }
            else
            {
                sMsg1 = "Loading Please Wait ...";
            }

            // Shows the loading message before any database work starts, so it stays visible while
            // the connection opens and the query runs.
            GarleVikUI.AddStatus(sMsg1);

            string sRefPath = getRefPath();

            // The reference path is handed to the control before any row is added to it.
            GarleVikUI.setTempPathParams(sRefPath, "");

            try
            {
                Manager.WriteLog("Trace : DBType = " + Manager.DBType.ToString());
                // The second State test also runs straight after a fresh InitiateConnection, and
                // calls it again if the connection is still not open. If anything throws, the
                // exception is only logged and execution carries on to the query.
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    if (oleDB == null)
                    {
                        InitiateConnection();
                    }
                    if (oleDB.State != System.Data.ConnectionState.Open)
                    {
                        InitiateConnection();
                    }
                }
                else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                {
                    if (sqlConn == null)
                    {
                        InitiateConnection();
                    }
                    if (sqlConn.State != System.Data.ConnectionState.Open)
                    {
                        InitiateConnection();
                    }
                }
            }
            catch (System.Exception ex)
            {
                Manager.WriteLog("Error in GarleVikUI_SearchStarted(1) - " + ex.Message);
            }

            // An empty BackupSet means every set is searched. A non-empty name is turned into its
            // ID by getBackupSetID; for example, a set whose ID is 7 gives searchID 7, and a
            // non-zero searchID lets the rows of the two special set names handled below be
            // listed.
            if (e.BackupSet != "")
                searchID = getBackupSetID(e.BackupSet);
            else
                AllBkpSet = true;

            // strLPBSID starts empty and is overwritten with each row's ID, so after the loop it
            // holds the ID of the last row read. strLPID holds searchID as text, for example "0"
            // for an all-sets search.
            Manager.strLPBSID = "";
            Manager.strLPID = searchID.ToString();

            // Hands the form's dsLPaths256 data set to Manager before GetLongPaths is called.
            Manager.objds256 = dsLPaths256;

            // Counts rows for the running status and for the final total. Duplicate rows of the
            // special sets are offset further down so they do not raise it.
            long lFileCnt = 0;
            string sVMName = "";
            string sVMFile = "";
            // These names, files and flags persist across rows. The name and file are cleared only
            // when a row from a different set comes along.
            bool bVMName = true;
            // Shared by both special set-name blocks. A path added by either block makes later
            // rows with that same path unlisted in the first block.
            ArrayList objvmPath = new ArrayList();
            string sHVName = "";
            string sHVFile = "";
            bool bHVName = true;

            // Called once per search, after strLPID and objds256 have been set on Manager.
            GetLongPaths();
            Manager.WriteLog("=>Manager.DBType - " + Manager.DBType);


            if (Manager.DBType == Manager.eDataBaseType.MDB)
            {
                try
                {
                    // The reader returned here stays open for the whole loop and is closed only
                    // after the last row has been read.
                    rd = RestoreQuery(searchID, e.Latest, e.SearchString, e.DateFrom, e.DateTo, AllBkpSet, e.AllDate, e.SearchDate, e.BackupLocation);
                    // With RestoreAll set, the reader is passed to get_Million_Data and then
                    // process_Million_Data, and rd is set to null so the row loop is skipped. The
                    // final status still runs and reports "(0 Files)", and SearchFinishedDelegate
                    // is still called.
                    if (Manager.RestoreAll)
                    {
                        get_Million_Data(rd);
                        process_Million_Data(this, e);
                        rd = null;
                    }

                    if (rd != null)
                    { 
                        while (rd.Read())
                        {
                            // This GetInt32 call has no DBNull guard, unlike several columns
                            // below, so every row must have a value in ID.
                            ID = rd.GetInt32(rd.GetOrdinal("ID"));
                            string sItemVMName = "";

                            sFileName = "";

                            if (Manager.strLPBSID == "")
                            {
                                Manager.strLPBSID = ID.ToString();
                            }
                            else
                            {
                                Manager.strLPBSID = ID.ToString();
                            }

                            // Convert.ToString turns DBNull into an empty string. A null LPathID,
                            // a blank one, or "0" (even with spaces around it) all leave bPathID
                            // false and LPathID 0. A value of "42" gives true and 42.
                            string sLPID = Convert.ToString(rd.GetValue(rd.GetOrdinal("LPathID")));
                            bPathID = false;
                            LPathID = 0;
                            if (!string.IsNullOrEmpty(sLPID))
                            {
                                if (!sLPID.Trim().Equals("0"))
                                {
                                    bPathID = true;
                                    LPathID = Convert.ToInt32(sLPID);
                                    Manager.WriteLog("**lngPathID - " + LPathID);
                                }
                            }


                            // A DBNull OrigName reads as an empty string here.
                            sFileName = Convert.ToString(rd["OrigName"]);
                            if (sFileName == string.Empty)
                            {
                                sFileName = Convert.ToString(rd["OrigName"]);
                            }

                            // A null File column falls back to the original name, so the path
                            // composition for the special sets below still has a value to work on.
                            if (rd.GetValue(rd.GetOrdinal("File")) == System.DBNull.Value)
                            {
                                sFile = sFileName;
                            }
                            else
                            {
                                sFile = rd.GetString(rd.GetOrdinal("File"));
                            }
                           
                            // Extension, SetNameID, DateStamp and Attributes are read with no
                            // DBNull checks. A null in any of them throws, which ends the whole
                            // load in the catch below. The Attributes text goes through
                            // GarleVikUI.DecryptString before it is stored on the row.
                            sExt = rd.GetString(rd.GetOrdinal("Extension"));
                            SetNameID = rd.GetInt32(rd.GetOrdinal("SetNameID"));
                            FileDate = rd.GetDateTime(rd.GetOrdinal("DateStamp"));
                            sAttrs = GarleVikUI.DecryptString(rd.GetString(rd.GetOrdinal("Attributes")));

                            // A null StoreMethod is treated the same as method 0.
                            if (rd.GetValue(rd.GetOrdinal("StoreMethod")) == System.DBNull.Value)
                            {
                                StoreMethod = 0;
                            }
                            else
                            {
                                StoreMethod = rd.GetInt32(rd.GetOrdinal("StoreMethod"));
                            }
                            // Method 0 builds the stored name from the Filename column, a dot and
                            // the extension; for example, "report" and "doc" give "report.doc".
                            // Any other method takes the StoreName column exactly as it is.
                            if (StoreMethod == 0)
                            {
                                sStoreName = rd.GetString(rd.GetOrdinal("Filename")) + "." + sExt;
                            }
                            else
                            {
                                sStoreName = rd.GetString(rd.GetOrdinal("StoreName"));
                            }
                            // EncryptMethod falls back to 0 and SubFolder to an empty string when
                            // their columns are null.
                            if (rd.GetValue(rd.GetOrdinal("EncryptMethod")) == System.DBNull.Value)
                            {
                                EncryptMethod = 0;
                            }
                            else
                            {
                                EncryptMethod = rd.GetInt32(rd.GetOrdinal("EncryptMethod"));
                            }
                            if (rd.GetValue(rd.GetOrdinal("SubFolder")) == System.DBNull.Value)
                            {
                                sSubFolder = "";
                            }
                            else
                            {
                                sSubFolder = rd.GetString(rd.GetOrdinal("SubFolder"));
                            }
                            // Comparing with DBNull.Value works as a reference test because DBNull
                            // has only one instance. Null sizes become 0.0.
                            if (rd["OrigSize"] == null || rd["OrigSize"] == System.DBNull.Value)
                            {
                                OrigSize = 0.0;
                            }
                            else
                            {
                                OrigSize = Convert.ToDouble(rd["OrigSize"]);
                            }

                            if (rd["PrepSize"] == null || rd["PrepSize"] == System.DBNull.Value)
                            {
                                PrepSize = 0.0;
                            }
                            else
                            {
                                PrepSize = Convert.ToDouble(rd["PrepSize"]);
                            }
                            // Patch falls back to 0 and Plugin to an empty string. An empty Plugin
                            // later sends the row to grouping by the first three characters of its
                            // name.
                            if (rd.GetValue(rd.GetOrdinal("Patch")) == System.DBNull.Value)
                            {
                                nPatch = 0;
                            }
                            else
                            {
                                nPatch = rd.GetInt32(rd.GetOrdinal("Patch"));
                            }
                            if (rd.GetValue(rd.GetOrdinal("Plugin")) == System.DBNull.Value)
                            {
                                sPlugIn = "";
                            }
                            else
                            {
                                sPlugIn = rd.GetString(rd.GetOrdinal("Plugin"));
                            }

                            if (rd.GetValue(rd.GetOrdinal("DependentFolder")) == System.DBNull.Value)
                            {
                                sDepFolder = "";
                            }
                            else
                            {
                                sDepFolder = rd.GetString(rd.GetOrdinal("DependentFolder"));
                            }

                            // A DependentFolder of exactly "Full" ends up on the cRestore object
                            // as an empty string, just like a null one.
                            if (sDepFolder == "Full")
                                sDepFolder = "";

                            if (rd.GetValue(rd.GetOrdinal("FullPFolder")) == System.DBNull.Value)
                            {
                                sFFolder = "";
                            }
                            else
                            {
                                sFFolder = rd.GetString(rd.GetOrdinal("FullPFolder"));
                            }
                            //Check if the Patch file exists
                            if (rd.GetValue(rd.GetOrdinal("PatchName")) == System.DBNull.Value)
                            {
                                // sPatchPath is cleared only in this null case. Otherwise it is
                                // rebuilt from AppendBS's result for getPatchRefPath followed by
                                // the patch name.
                                sPatchPath = null;
                            }
                            else
                            {
                                sPatchName = rd.GetString(rd.GetOrdinal("PatchName"));
                                if (sPatchName != null || sPatchName != "" || sPatchName != " ")
                                {
                                    sPatchPath = GarleVikUI.AppendBS(getPatchRefPath()) + sPatchName;
                                }
                            }

                            // bPatchExists is worked out again for every row, by calling
                            // File.Exists on the current sPatchPath.
                            bPatchExists = false;
                            if (sPatchPath != null && File.Exists(sPatchPath))
                            {
                                bPatchExists = true;
                            }

                            // For rows with this SetName, sVMFile remembers one machine's path
                            // across consecutive rows. The first such row adopts its File value. A
                            // later row whose Plugin column equals the remembered path keeps that
                            // path, and any other row adopts its own File. Every case sets sPlugIn
                            // to sVMFile with its FileNameOnly text replaced by that of sFileName.
                            if (rd.GetString(rd.GetOrdinal("SetName")) == "VMware")
                            {
                                if (sVMFile == "")
                                {
                                    sVMFile = sFile;
                                    sPlugIn = sVMFile.Replace(GarleVikUI.FileNameOnly(sVMFile), GarleVikUI.FileNameOnly(sFileName));
                                }
                                else if (sPlugIn == sVMFile)
                                {
                                    sPlugIn = sVMFile.Replace(GarleVikUI.FileNameOnly(sVMFile), GarleVikUI.FileNameOnly(sFileName));
                                }
                                else
                                {
                                    sVMFile = sFile;
                                    sPlugIn = sVMFile.Replace(GarleVikUI.FileNameOnly(sVMFile), GarleVikUI.FileNameOnly(sFileName));
                                }

                                // The group title is the set-name prefix followed by the file name
                                // with every ".vmx" occurrence removed.
                                sVMName = "VMware - " + GarleVikUI.FileNameOnly(sVMFile).Replace(".vmx", "");
                                // sPatchPath is overwritten with this marker after bPatchExists
                                // was computed. The cRestore therefore gets the marker as
                                // PatchName, while bPatchExists still reflects the real file
                                // check.
                                sPatchPath = "VMBackup";

                                // bVMName is true only for the first row whose composed sPlugIn is
                                // not yet in objvmPath. A repeat sets it false, which keeps that
                                // row out of the list further down.
                                if (objvmPath.Count > 0)
                                {
                                    if (!objvmPath.Contains(sPlugIn))
                                    {
			                            objvmPath.Add(sPlugIn);
                                        bVMName = true;
                                    }
                                    else
                                        bVMName = false;
                                }
                                else
                                {
                                    objvmPath.Add(sPlugIn);
                                    bVMName = true;
                                }

                                // Manager keeps the file name of the last matching row. This
                                // method sets the flag but never clears it.
                                Manager.strVMFilePath = sFileName;
                                Manager.bSIsVMBackup = true;
                            }
                            else
                            {
                                // A row from any other set clears the name and file, so the next
                                // matching row starts a fresh path from its own File value.
                                sVMName = "";
                                sVMFile = "";
                            }
                            
                            //HV changes
                            if (rd.GetString(rd.GetOrdinal("SetName")) == "Hyper-V")
                            {
                                if (sHVFile == "")
                                {
                                    sHVFile = sFile;
                                    sPlugIn = sHVFile.Replace(GarleVikUI.FileNameOnly(sHVFile), GarleVikUI.FileNameOnly(sFileName));
                                }
                                else if (sPlugIn == sHVFile)
                                {
                                    sPlugIn = sHVFile.Replace(GarleVikUI.FileNameOnly(sHVFile), GarleVikUI.FileNameOnly(sFileName));
                                }
                                else
                                {
                                    sHVFile = sFile;
                                    sPlugIn = sHVFile.Replace(GarleVikUI.FileNameOnly(sHVFile), GarleVikUI.FileNameOnly(sFileName));
                                }

                                sHVName = "Hyper-V - " + GarleVikUI.FileNameOnly(sHVFile).Replace(".vhdx", "");
                                sPatchPath = "Hyperv";
                                

                                if (objvmPath.Count > 0)
                                {
                                    if (!objvmPath.Contains(sPlugIn))
                                    {
                                        objvmPath.Add(sPlugIn);
                                        bHVName = true;
                                    }
                                    else
                                        bHVName = true;
                                }
                                else
                                {
                                    objvmPath.Add(sPlugIn);
                                    bHVName = true;
                                }

                                // Manager keeps the last matching row's file name and sets this
                                // set's flag.
                                Manager.strHVFilePath = sFileName;
                                Manager.bSIsHVBackup = true;
                            }
                            else
                            {
                                // Rows from other sets clear this block's name and file, so a
                                // later matching row starts over.
                                sHVName = "";
                                sHVFile = "";
                            }
                            //HV changes end

                            objFile = new cRestore(ID, sFileName, sExt, sSubFolder, SetNameID, FileDate, sAttrs, sFileName, StoreMethod, sStoreName, EncryptMethod, sPlugIn, sFile, OrigSize, PrepSize, nPatch, "", false, "", LPathID);
                            objFile.bPathID = bPathID;
                            objFile.FullPFolder = sFFolder;

                            objFile.PatchName = sPatchPath;
                            objFile.bPatchExists = bPatchExists;
                            objFile.DependentFolder = sDepFolder;

                            // The naming logic below reads FileName, DateStamp and PlugIn back
                            // from objFile rather than using the locals that were passed in.
                            sOrigName = objFile.FileName;
                            FileDate = objFile.DateStamp;
                            PlugIn = objFile.PlugIn;

                            // A non-empty PlugIn decides both GroupName and the display name
                            // sOrigName, through the chain of plugin tests below. An empty PlugIn
                            // groups the row by the start of its own name instead.
                            if (PlugIn != "")
                            {
                                // For these five plugin names, the group and the display name both
                                // become the plugin name. The second test after the chain then
                                // doubles the display name, for example to "System State\System
                                // State".
                                if (PlugIn == "System State" ||
                                    PlugIn == "Active Directory" ||
                                    PlugIn == "Exchange Server(VSS)" ||
                                    PlugIn == "Exchange Server-Database Level" ||
                                    PlugIn == "Active Directory(VSS)")
                                {
                                    GroupName = PlugIn;
                                    sOrigName = PlugIn;
                                }
                                else if (PlugIn == "SQL Server")
                                {
                                    GroupName = PlugIn;
                                }
                                else if (PlugIn == "SharePoint")
                                {
                                    GroupName = PlugIn;

                                    string sSPDir = Path.GetDirectoryName(sOrigName);
                                    string sUpLevel1 = Manager.GetUpOneFolderLevel(sSPDir);
                                    if (sUpLevel1 == "Site Collections")
                                    {
                                        string sWebName = Path.GetFileNameWithoutExtension(sOrigName);
                                        sOrigName = GroupName + "\\" + Manager.ConvertSPWebsite(sWebName, true);
                                    }
                                    else
                                    {
                                        sOrigName = GroupName + "\\" + PlugIn + " (Full)";
                                    }
                                }
                                else if (PlugIn == "Exchange Server")
                                {
                                    // These plugins show the row under its raw File column.
                                    // GetString throws if File is null for such a row.
                                    GroupName = "Exchange Server";
                                    sOrigName = rd.GetString(rd.GetOrdinal("File"));
                                }
                                else if (PlugIn == "Full Image Backup")
                                {                                 
                                    GroupName = "Full Image Backup";
                                    sOrigName = rd.GetString(rd.GetOrdinal("File"));
                                }
                                else
                                {
                                    // The Length > 15 test keeps Substring(1, 15) in range, since
                                    // that call needs at least 16 characters. A match on that
                                    // slice files the row under "Exchange Server" using its File
                                    // column. Otherwise the plugin name is used for both the group
                                    // and the display name.
                                    if (PlugIn.Length > 15)
                                    {
                                        if (PlugIn.Substring(1, 15) == "Exchange Server")
                                        {
                                            GroupName = "Exchange Server";
                                            sOrigName = rd.GetString(rd.GetOrdinal("File"));
                                        }
                                        else
                                        {
                                            GroupName = PlugIn;
                                            sOrigName = PlugIn;
                                        }
                                    }
                                    else
                                    {
                                        GroupName = PlugIn;
                                        sOrigName = PlugIn;
                                    }

                                }

                                if (GroupName == "SQL Server")
                                {
                                    // The display becomes "SQL Server\name", where name is
                                    // OnlyFileName applied to FileNameOnly's result, joined with
                                    // Path.Combine.
                                    sOrigName = Path.Combine(GroupName, GarleVikUI.OnlyFileName(GarleVikUI.FileNameOnly(sOrigName)));
                                }
                                else if (PlugIn == "System State" ||
                                         PlugIn == "Active Directory" ||
                                         PlugIn == "Exchange Server(VSS)" ||
                                         PlugIn == "Exchange Server-Database Level" ||
                                         PlugIn == "Active Directory(VSS)")
                                {
                                    PlugIn = GroupName;
                                    sOrigName = GroupName + "\\" + PlugIn;
                                }
                                
                            }
                            else
                            {
                                // Rows without a plugin are grouped by the first three characters
                                // of their name; for example, "C:\Users\a.txt" goes under "C:\".
                                // The name must be at least three characters long, or Substring
                                // throws into the catch.
                                if (sItemVMName == "")
                                {
                                    GroupName = sOrigName.Substring(0, 3);
                                }
                                else
                                {
                                    GroupName = sItemVMName.Substring(0, 3);
                                }
                            }

                            // Rows in this group are added with their bare display name, with no
                            // date suffix, and skip the set-name filters below.
                            if (GroupName == "Exchange Server")
                            {
                                GarleVikUI.DelegateAddItem(GroupName, sOrigName, objFile);
                            }
                            else
                            {
                                if (sItemVMName == "")
                                {
                                    // Every other row gets " - " plus the DateStamp in the current
                                    // culture's default format. Entries from different backups of
                                    // the same file therefore get different display names.
                                    sOrigName = sOrigName + " - " + FileDate.ToString();
                                }
                                else
                                {
                                    sOrigName = sItemVMName + " - " + FileDate.ToString();
                                }


                                // Rows of this set are listed only in a named-set search (searchID
                                // not 0) and only when bVMName marks the first row for that path.
                                // A skipped duplicate gets a -1 here that the +1 below cancels, so
                                // 5 stays 5. In an all-sets search these rows are not listed but
                                // are still counted.
                                if (rd.GetString(rd.GetOrdinal("SetName")) == "VMware")
                                {
                                    if (searchID != 0)
                                    {
                                        if (bVMName)
                                        {
                                            GarleVikUI.DelegateAddItem(sVMName, sOrigName, objFile);
                                        }
                                        else
                                        {
                                            lFileCnt = lFileCnt - 1;
                                        }

                                    }
                                }
                                else if (rd.GetString(rd.GetOrdinal("SetName")) == "Hyper-V")
                                {
                                    // Applies the same named-set-only rule to the second special
                                    // set, using bHVName and sHVName as the group title.
                                    if (searchID != 0)
                                    {
                                        if (bHVName)
                                        {
                                            GarleVikUI.DelegateAddItem(sHVName, sOrigName, objFile);
                                        }
                                        else
                                        {
                                            lFileCnt = lFileCnt - 1;
                                        }

                                    }
                                }
                                else
                                {
                                    // In an all-sets search, rows of the "Full Image Backup" set
                                    // are left out of the list but still counted. A named-set
                                    // search lists them.
                                    if (searchID == 0)
                                    {
                                        if (!(rd.GetString(rd.GetOrdinal("SetName")) == "Full Image Backup"))
                                        {
                                            string sPermissionOrigName = sOrigName.Replace(sOrigName.Substring(0, 12), "Permission Files:");
                                            if (sOrigName.Contains(@"\Temp\NTFS\p@"))
                                            {
                                                GarleVikUI.DelegateAddItem("Permission Files", sPermissionOrigName, objFile);
                                            }
                                            else
                                            {
                                                GarleVikUI.DelegateAddItem(GroupName, sOrigName, objFile);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        // Applies the same permission-file split as the all-sets
                                        // branch, here to every row of a named-set search.
                                        string sPermissionOrigName = sOrigName.Replace(sOrigName.Substring(0, 12), "Permission Files:");
                                        if (sOrigName.Contains(@"\Temp\NTFS\p@"))
                                        {
                                            GarleVikUI.DelegateAddItem("Permission Files", sPermissionOrigName, objFile);
                                        }
                                        else
                                        {
                                            GarleVikUI.DelegateAddItem(GroupName, sOrigName, objFile);
                                        }
                                    }
                                }
                            }

                            // The count goes up for every row read, whether it was listed or not.
                            // Only the duplicate rows of the special sets are cancelled out by the
                            // decrement above.
                            lFileCnt = lFileCnt + 1;

                            // The language file is read again on every row. The running status has
                            // the form "message (n)", for example "Loading Please Wait ... (37)".
                            if (bLoadCustom)
                            {
                                sMsg1 = GetIniFileString(langfile, "restore", "MsgLoading", "Loading Please Wait ...");
                            }
                            else
                            {
                                sMsg1 = "Loading Please Wait ...";
                            }

                            GarleVikUI.AddStatus(sMsg1 + " (" + lFileCnt + ")");
                        }
                        // Reached only when the loop finishes. If an exception occurs mid-loop,
                        // this Close is skipped and the catch closes only the connection.
                        rd.Close();
                    }
                    if (bLoadCustom)
                    {
                        // The final status reads, for example, "Select files to restore (12
                        // Files)". The custom variant puts a space in front of the Msg7 text from
                        // the file.
                        sMsg1 = GetIniFileString(langfile, "restore", "MsMsgRestore", "Select files to restore");
                        sMsg2 = " " + GetIniFileString(langfile, "restore", "Msg7", " Files)");
                    }
                    else
                    {
                        sMsg1 = "Select files to restore";
                        sMsg2 = " Files)";
                    }

                    GarleVikUI.AddStatus(sMsg1 + " (" + lFileCnt + sMsg2);
                    // Called only on success. When an exception occurs, the catch logs it and
                    // closes the connection without calling this.
                    GarleVikUI.SearchFinishedDelegate();
                    // The connection is closed after every search. The State checks at the start
                    // of the next search or check event call InitiateConnection again.
                    oleDB.Close();
                }
                catch (System.Exception ex)
                {
                    Manager.WriteLog("Error in GarleVikUI_SearchStarted() - " + ex.Message);
                    oleDB.Close();
                }
            }
            else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
            {
                try
                {
                   
                    // Takes the same filters as the OleDb call and follows the same RestoreAll
                    // hand-off and nulling of the reader.
                    rdSQL = RestoreQuery_SQL(searchID, e.Latest, e.SearchString, e.DateFrom, e.DateTo, AllBkpSet, e.AllDate, e.SearchDate, e.BackupLocation);
                    if (Manager.RestoreAll)
                    {
                        get_Million_Data(rdSQL);
                        process_Million_Data(this, e);
                        rdSQL = null;
                    }

                    if (rdSQL != null)
                    {
                        while (rdSQL.Read())
                        {
                            // In this loop, every column is checked for both DBNull and an empty
                            // string before conversion, with a fallback to 0, an empty string,
                            // 0.00 or the current time. A null or empty ID becomes 0.
                            if (!rdSQL["ID"].Equals(DBNull.Value) && Convert.ToString(rdSQL["ID"]) != "")
                            {
                                ID = Convert.ToInt32(rdSQL["ID"]);
                            }
                            else
                            {
                                ID = 0;
                            }
                            string sItemVMName = "";

                            sFileName = "";

                            if (Manager.strLPBSID == "")
                            {
                                Manager.strLPBSID = ID.ToString();
                            }
                            else
                            {
                                Manager.strLPBSID = ID.ToString();
                            }

                            // Follows the same LPathID rule as the OleDb loop: null, blank or "0"
                            // leaves bPathID false and LPathID 0.
                            string sLPID = Convert.ToString(rdSQL.GetValue(rdSQL.GetOrdinal("LPathID")));
                            bPathID = false;
                            LPathID = 0;
                            if (!string.IsNullOrEmpty(sLPID))
                            {
                                if (!sLPID.Trim().Equals("0"))
                                {
                                    bPathID = true;
                                    LPathID = Convert.ToInt32(sLPID);
                                    Manager.WriteLog("LPathID - " + LPathID);
                                }
                            }

                            
                            sFileName = Convert.ToString(rdSQL["OrigName"]);
                            if (sFileName == string.Empty)
                            {
                                if (!rdSQL["OrigName"].Equals(DBNull.Value) && Convert.ToString(rdSQL["OrigName"]) != "")
                                {
                                    sFileName = Convert.ToString(rdSQL["OrigName"]);
                                }
                                else
                                {
                                    sFileName = "";
                                }
                                
                            }

                            // A null or empty File falls back to the original name.
                            if (!rdSQL["File"].Equals(DBNull.Value) && Convert.ToString(rdSQL["File"]) != "")
                            {
                                sFile = Convert.ToString(rdSQL["File"]);
                            }
                            else
                            {
                                sFile = sFileName;
                            }
                            if (!rdSQL["File"].Equals(DBNull.Value) && Convert.ToString(rdSQL["File"]) != "")
                            {
                                sFile = Convert.ToString(rdSQL["File"]);
                            }
                            else
                            {
                                sFile = sFileName;
                            }
                                              
                            if (!rdSQL["Extension"].Equals(DBNull.Value) && Convert.ToString(rdSQL["Extension"]) != "")
                            {
                                sExt = Convert.ToString(rdSQL["Extension"]);
                            }
                            else
                            {
                                sExt = "";
                            }
                            if (!rdSQL["SetNameID"].Equals(DBNull.Value) && Convert.ToString(rdSQL["SetNameID"]) != "")
                            {
                                SetNameID = Convert.ToInt32(rdSQL["SetNameID"]);
                            }
                            else
                            {
                                SetNameID = 0;
                            }
                            // A missing DateStamp is replaced by DateTime.Now at read time, so
                            // such rows show the load time in their display suffix.
                            if (!rdSQL["DateStamp"].Equals(DBNull.Value) && Convert.ToString(rdSQL["DateStamp"]) != "")
                            {
                                FileDate = Convert.ToDateTime(rdSQL["DateStamp"]);

                            }
                            else
                            {
                                FileDate = System.DateTime.Now;
                            }
                            if (!rdSQL["Attributes"].Equals(DBNull.Value) && Convert.ToString(rdSQL["Attributes"]) != "")
                            {
                                sAttrs = GarleVikUI.DecryptString(Convert.ToString(rdSQL["Attributes"]));
                            }
                            else
                            {
                                sAttrs = "";
                            }
                            // StoreMethod and EncryptMethod go through Convert.ToInt16, so a value
                            // outside the Int16 range throws into the catch.
                            if (!rdSQL["StoreMethod"].Equals(DBNull.Value) && Convert.ToString(rdSQL["StoreMethod"]) != "")
                            {
                                StoreMethod = Convert.ToInt16(rdSQL["StoreMethod"]);
                            }
                            else
                            {
                                StoreMethod = 0;
                            }
                            // Uses the same stored-name rule as the OleDb loop. A missing Filename
                            // or StoreName gives an empty stored name rather than an exception.
                            if (StoreMethod == 0)
                            {
                                if (!rdSQL["Filename"].Equals(DBNull.Value) && Convert.ToString(rdSQL["Filename"]) != "")
                                {
                                    sStoreName = Convert.ToString(rdSQL["Filename"]) + "." + sExt;
                                }
                                else
                                {
                                    sStoreName = "";
                                }

                            }
                            else
                            {
                                if (!rdSQL["StoreName"].Equals(DBNull.Value) && Convert.ToString(rdSQL["StoreName"]) != "")
                                {
                                    sStoreName = Convert.ToString(rdSQL["StoreName"]);
                                }
                                else
                                {
                                    sStoreName = "";
                                }

                            }
                            if (!rdSQL["EncryptMethod"].Equals(DBNull.Value) && Convert.ToString(rdSQL["EncryptMethod"]) != "")
                            {
                                EncryptMethod = Convert.ToInt16(rdSQL["EncryptMethod"]);
                            }
                            else
                            {
                                EncryptMethod = 0;
                            }
                            if (!rdSQL["SubFolder"].Equals(DBNull.Value) && Convert.ToString(rdSQL["SubFolder"]) != "")
                            {
                                sSubFolder = Convert.ToString(rdSQL["SubFolder"]);
                            }
                            else
                            {
                                sSubFolder = "";
                            }
                            if (!rdSQL["OrigSize"].Equals(DBNull.Value) && Convert.ToString(rdSQL["OrigSize"]) != "")
                            {
                                OrigSize = Convert.ToDouble(rdSQL["OrigSize"]);
                            }
                            else
                            {
                                OrigSize = 0.00;
                            }
                            if (!rdSQL["PrepSize"].Equals(DBNull.Value) && Convert.ToString(rdSQL["PrepSize"]) != "")
                            {
                                PrepSize = Convert.ToDouble(rdSQL["PrepSize"]);
                            }
                            else
                            {
                                PrepSize = 0.00;
                            }
                            if (!rdSQL["Patch"].Equals(DBNull.Value) && Convert.ToString(rdSQL["Patch"]) != "")
                            {
                                nPatch = Convert.ToInt32(rdSQL["Patch"]);
                            }
                            else
                            {
                                nPatch = 0;
                            }
                            if (!rdSQL["Plugin"].Equals(DBNull.Value) && Convert.ToString(rdSQL["Plugin"]) != "")
                            {
                                sPlugIn = Convert.ToString(rdSQL["Plugin"]);
                            }
                            else
                            {
                                sPlugIn = "";
                            }
                            if (!rdSQL["DependentFolder"].Equals(DBNull.Value) && Convert.ToString(rdSQL["DependentFolder"]) != "")
                            {
                                sDepFolder = Convert.ToString(rdSQL["DependentFolder"]);
                            }
                            else
                            {
                                sDepFolder = "";
                            }
                            if (sDepFolder == "Full")
                                sDepFolder = "";
                            if (!rdSQL["FullPFolder"].Equals(DBNull.Value) && Convert.ToString(rdSQL["FullPFolder"]) != "")
                            {
                                sFFolder = Convert.ToString(rdSQL["FullPFolder"]);
                            }
                            else
                            {
                                sFFolder = "";
                            }
                                                    
                            // A non-empty PatchName rebuilds sPatchPath. A null or empty one
                            // clears it, and bPatchExists then stays false.
                            if (!rdSQL["PatchName"].Equals(DBNull.Value) && Convert.ToString(rdSQL["PatchName"]) != "")
                            {
                                sPatchName = Convert.ToString(rdSQL["PatchName"]);
                                if (sPatchName != null || sPatchName != "" || sPatchName != " ")
                                {
                                    sPatchPath = GarleVikUI.AppendBS(getPatchRefPath()) + sPatchName;
                                }
                            }
                            else
                            {
                                sPatchPath = null;
                            }

                            bPatchExists = false;
                            if (sPatchPath != null && File.Exists(sPatchPath))
                            {
                                bPatchExists = true;
                            }

                            // The DBNull test guards the SetName comparison. The composition of
                            // sPlugIn, the group title, the marker and the duplicate check are the
                            // same as in the OleDb loop.
                            if (!rdSQL["SetName"].Equals(DBNull.Value) && Convert.ToString(rdSQL["SetName"]) == "VMware")
                            {

                                if (sVMFile == "")
                                {
                                    sVMFile = sFile;
                                    sPlugIn = sVMFile.Replace((GarleVikUI.FileNameOnly(sVMFile)), GarleVikUI.FileNameOnly(sFileName));
                                }
                                else if (sPlugIn == sVMFile)
                                {
                                    sPlugIn = sVMFile.Replace((GarleVikUI.FileNameOnly(sVMFile)), GarleVikUI.FileNameOnly(sFileName));
                                }
                                else
                                {
                                    sVMFile = sFile;
                                    sPlugIn = sVMFile.Replace((GarleVikUI.FileNameOnly(sVMFile)), GarleVikUI.FileNameOnly(sFileName));
                                }

                                sVMName = "VMware - " + GarleVikUI.FileNameOnly(sVMFile).Replace(".vmx", "");
                                sPatchPath = "VMBackup";


                                if (objvmPath.Count > 0)
                                {
                                    if (!objvmPath.Contains(sPlugIn))
                                    {
                                        objvmPath.Add(sPlugIn);
                                        bVMName = true;
                                    }
                                    else
                                        bVMName = false;
                                }
                                else
                                {
                                    objvmPath.Add(sPlugIn);
                                    bVMName = true;
                                }

                                Manager.strVMFilePath = sFileName;
                                Manager.bSIsVMBackup = true;
                            }
                            else
                            {
                                sVMName = "";
                                sVMFile = "";
                            }

                            // Logs the original name and the File value side by side for each row.
                            Manager.WriteLog("sfile - " + sFileName + "; sFileOnly - " + sFile);

                            // Takes the same constructor arguments and follow-up property
                            // assignments as the OleDb loop.
                            objFile = new cRestore(ID, sFileName, sExt, sSubFolder, SetNameID, FileDate, sAttrs, sFileName, StoreMethod, sStoreName, EncryptMethod, sPlugIn, sFile, OrigSize, PrepSize, nPatch, "", false, "", LPathID);
                            objFile.bPathID = bPathID;
                            objFile.FullPFolder = sFFolder;

                            objFile.PatchName = sPatchPath;
                            objFile.bPatchExists = bPatchExists;
                            objFile.DependentFolder = sDepFolder;

                            sOrigName = objFile.FileName;
                            FileDate = objFile.DateStamp;
                            PlugIn = objFile.PlugIn;

                            // Uses the same plugin grouping chain as the OleDb loop, producing
                            // GroupName and the display name.
                            if (PlugIn != "")
                            {
                                if (PlugIn == "System State" ||
                                    PlugIn == "Active Directory" ||
                                    PlugIn == "Exchange Server(VSS)" ||
                                    PlugIn == "Exchange Server-Database Level" ||
                                    PlugIn == "Active Directory(VSS)")
                                {
                                    GroupName = PlugIn;
                                    sOrigName = PlugIn;
                                }
                                else if (PlugIn == "SQL Server")
                                {
                                    GroupName = PlugIn;
                                }
                                else if (PlugIn == "SharePoint")
                                {
                                    GroupName = PlugIn;

                                    string sSPDir = Path.GetDirectoryName(sOrigName);
                                    string sUpLevel1 = Manager.GetUpOneFolderLevel(sSPDir);
                                    if (sUpLevel1 == "Site Collections")
                                    {
                                        string sWebName = Path.GetFileNameWithoutExtension(sOrigName);
                                        sOrigName = GroupName + "\\" + Manager.ConvertSPWebsite(sWebName, true);
                                    }
                                    else
                                    {
                                        sOrigName = GroupName + "\\" + PlugIn + " (Full)";
                                    }

                                }
                                else if (PlugIn == "Exchange Server")
                                {
                                    GroupName = "Exchange Server";
                                    // Unlike the guarded reads above, File is read here with
                                    // GetString, which throws if the value is null.
                                    sOrigName = rdSQL.GetString(rdSQL.GetOrdinal("File"));
                                }
                                else if (PlugIn == "Full Image Backup")
                                {
                                    GroupName = "Full Image Backup";
                                    sOrigName = rdSQL.GetString(rdSQL.GetOrdinal("File"));
                                }
                                else
                                {
                                    if (PlugIn.Length > 15)
                                    {
                                        if (PlugIn.Substring(1, 15) == "Exchange Server")
                                        {
                                            GroupName = "Exchange Server";
                                            sOrigName = rdSQL.GetString(rdSQL.GetOrdinal("File"));
                                        }
                                        else
                                        {
                                            GroupName = PlugIn;
                                            sOrigName = PlugIn;
                                        }
                                    }
                                    else
                                    {
                                        GroupName = PlugIn;
                                        sOrigName = PlugIn;
                                    }

                                }

                                if (GroupName == "SQL Server")
                                {
                                    sOrigName = Path.Combine(GroupName, GarleVikUI.OnlyFileName(GarleVikUI.FileNameOnly(sOrigName)));
                                }
                                else if (PlugIn == "System State" ||
                                         PlugIn == "Active Directory" ||
                                         PlugIn == "Exchange Server(VSS)" ||
                                         PlugIn == "Exchange Server-Database Level" ||
                                         PlugIn == "Active Directory(VSS)")
                                {
                                    PlugIn = GroupName;
                                    sOrigName = GroupName + "\\" + PlugIn;
                                }

                            }
                            else
                            {
                                // Rows without a plugin are grouped by their first three
                                // characters, so the name must be at least three characters long.
                                if (sItemVMName == "")
                                {
                                    GroupName = sOrigName.Substring(0, 3);
                                }
                                else
                                {
                                    GroupName = sItemVMName.Substring(0, 3);
                                }
                            }

                            // Rows in this group are added without a date suffix and skip the
                            // set-name filters.
                            if (GroupName == "Exchange Server")
                            {
                                GarleVikUI.DelegateAddItem(GroupName, sOrigName, objFile);
                            }
                            else
                            {
                                if (sItemVMName == "")
                                {
                                    sOrigName = sOrigName + " - " + FileDate.ToString();
                                }
                                else
                                {
                                    sOrigName = sItemVMName + " - " + FileDate.ToString();
                                }

                                // Convert.ToString turns a null SetName into an empty string, so
                                // such rows fall through to the general branch.
                                if (Convert.ToString(rdSQL["SetName"]) == "VMware")
                                {
                                    if (searchID != 0)
                                    {
                                        if (bVMName)
                                        {
                                            GarleVikUI.DelegateAddItem(sVMName, sOrigName, objFile);
                                        }
                                        else
                                        {
                                            lFileCnt = lFileCnt - 1;
                                        }
                                    }
                                }
                                else
                                {
                                    // Every SetName other than the one tested above reaches this
                                    // branch. All-sets searches leave out "Full Image Backup"
                                    // rows, and names under \Temp\NTFS\p@ go to "Permission
                                    // Files".
                                    if (searchID == 0)
                                    {
                                        if (!(Convert.ToString(rdSQL["SetName"]) == "Full Image Backup"))
                                        {

                                            string sPermissionOrigName = sOrigName.Replace(sOrigName.Substring(0, 12), "Permission Files:");
                                            if (sOrigName.Contains(@"\Temp\NTFS\p@"))
                                            {
                                                GarleVikUI.DelegateAddItem("Permission Files", sPermissionOrigName, objFile);
                                            }
                                            else
                                            {
                                                GarleVikUI.DelegateAddItem(GroupName, sOrigName, objFile);
                                            }
                                        }
                                    }
                                    else
                                    {
                                        string sPermissionOrigName = sOrigName.Replace(sOrigName.Substring(0, 12), "Permission Files:");
                                        if (sOrigName.Contains(@"\Temp\NTFS\p@"))
                                        {
                                            GarleVikUI.DelegateAddItem("Permission Files", sPermissionOrigName, objFile);
                                        }
                                        else
                                        {
                                            GarleVikUI.DelegateAddItem(GroupName, sOrigName, objFile);
                                        }
                                    }

                                }
                            }

                            // Counts every row read, with duplicates of the special set offset by
                            // the decrement above.
                            lFileCnt = lFileCnt + 1;

                            if (bLoadCustom)
                            {
                                sMsg1 = GetIniFileString(langfile, "restore", "MsgLoading", "Loading Please Wait ...");
                            }
                            else
                            {
                                sMsg1 = "Loading Please Wait ...";
                            }

                            // The running status is rebuilt from the language file on each row, in
                            // the same way as in the OleDb loop.
                            GarleVikUI.AddStatus(sMsg1 + " (" + lFileCnt + ")");
                        }
                        // Reached only after the loop completes normally.
                        rdSQL.Close();
                    }
                    // Builds the same final "(n Files)" status as the OleDb path.
                    if (bLoadCustom)
                    {
                        sMsg1 = GetIniFileString(langfile, "restore", "MsMsgRestore", "Select files to restore");
                        sMsg2 = " " + GetIniFileString(langfile, "restore", "Msg7", " Files)");
                    }
                    else
                    {
                        sMsg1 = "Select files to restore";
                        sMsg2 = " Files)";
                    }

                    GarleVikUI.AddStatus(sMsg1 + " (" + lFileCnt + sMsg2);
                    // As in the OleDb path, this is skipped when an exception reaches the catch
                    // below.
                    GarleVikUI.SearchFinishedDelegate();
                    sqlConn.Close();
                }
                catch (System.Exception ex)
                {
                    Manager.WriteLog("Error in GarleVikUI_SearchStarted() - " + ex.Message);
                    sqlConn.Close();
                }
            }
        }
    
        #endregion

        #region Events
        /// <summary>
        /// Runs when an item's check state changes in the browser. A positive FileID that is
        /// checked gets its Restore column set to -1 in the Catalog table, unless
        /// Manager.ResumeRestore is set. An unchecked one goes to ResetMarkedFile. IDs of 0 or
        /// below are ignored, and the outer catch swallows every exception without logging it.
        /// </summary>
        private void GarleVikUI_Checked(object sender, FileIDEventArgs e)
        {
            Manager.WriteLog("CALLING GarleVikUI_Checked()...");
            long ID = 0;
            string sQuery = "";
            try
            {
                ID = e.FileID;

                if (ID > 0)
                {
                    if (e.Checked == true) //CatID is not zero. A specific file is selected for restore
                    {
                        // While ResumeRestore is set, checking an item leaves the database
                        // unchanged, but unchecking still calls ResetMarkedFile.
                        if (!Manager.ResumeRestore)
                        {
                            // The ID is bound as a parameter instead of being written into the
                            // command text.
                            sQuery = "UPDATE [Catalog] Set [Restore]=-1 Where [ID]=@ID";
                            Manager.WriteLog("QUERY - " + sQuery);
                            #region Mark File of Restore in Database
                            if (Manager.DBType == Manager.eDataBaseType.MDB)
                            {
                                // OleDb binds parameters by position, so the single value added
                                // below fills the one @ID placeholder whatever its name.
                                OleDbCommand oCmd = new OleDbCommand();
                                try
                                {
                                    // These are the same two connection checks used at the start
                                    // of a search: if oleDB is null or not open,
                                    // InitiateConnection runs.
                                    if (oleDB == null)
                                    {
                                        InitiateConnection();
                                    }
                                    if (oleDB.State != System.Data.ConnectionState.Open)
                                    {
                                        InitiateConnection();
                                    }

                                    oCmd.Connection = oleDB;

                                    oCmd.CommandText = sQuery;
                                    oCmd.Parameters.AddWithValue("@ID", ID);
                                    // The affected-row count is ignored, so an ID with no matching
                                    // row changes nothing and raises no error.
                                    oCmd.ExecuteNonQuery();
                                }
                                catch (System.Exception ex)
                                {
                                    // On failure the shared connection is closed and the error is
                                    // logged. The next call's State check then runs
                                    // InitiateConnection again.
                                    oleDB.Close();
                                    oCmd = null;
                                    Manager.WriteLog("Error in GarleVikUI_Checked() - " + ex.Message);
                                }
                            }
                            else if (Manager.DBType == Manager.eDataBaseType.MSSQL)
                            {
                                // SqlClient binds @ID by name, and the same null and State checks
                                // on sqlConn run before the command is executed.
                                SqlCommand sqlCommand = new SqlCommand();
                                try
                                {
                                    if (sqlConn == null)
                                    {
                                        InitiateConnection();
                                    }
                                    if (sqlConn.State != System.Data.ConnectionState.Open)
                                    {
                                        InitiateConnection();
                                    }
                                    sqlCommand.Connection = sqlConn;
                                    sqlCommand.CommandText = sQuery;
                                    sqlCommand.Parameters.AddWithValue("@ID", ID);
                                    sqlCommand.ExecuteNonQuery();
                                }
                                catch (System.Exception ex)
                                {
                                    // Closes the shared SQL connection after a failed update. The
                                    // next search or check event reopens it through its State
                                    // check.
                                    sqlConn.Close();
                                    sqlCommand = null;
                                    Manager.WriteLog("Error in GarleVikUI_Checked() - " + ex.Message);
                                }
                            }
                            #endregion
                        }
                    }
                    else
                    {
                        ResetMarkedFile(ID);//Reset the file in the database as un-selected file.
                    }
                }
            }
            catch (System.Exception)
            {
            }

        }
        #endregion 

    }
   
}
