/*
 * Loads a backup set's extension and wildcard filter rows into the form's shared filter fields,
 * tests file paths against those wildcard patterns, and writes catalog and audit rows for a backup
 * run. get_Other_Exclusions fills arrWildCards and the inclusion, exclusion and wildcard lists,
 * and CheckGlobalFilters reads arrWildCards, so loading has to happen before filtering sees the
 * current set. Append_Catalog_OLD walks lstFinalList and may call gen_Trans_DB or IncrementFolder
 * when the shared Counter totals reach thresholds, then inserts one catalog row per file while
 * advancing those totals. set_Backup_Audit records a start row in BackupAudit through OleDb or
 * SqlClient, depending on the configured database type. Most errors are caught and logged rather
 * than thrown, so callers see failures through the log, the counters and flags such as bSetAudit.
 */
using System;
using System.Diagnostics;
using System.Security.Principal;
using System.Windows.Forms;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.IO;
using System.IO.Compression;
using Delimon.Win32.IO;
using System.ServiceProcess;
using System.Linq;
using System.Net.Sockets;

using Microsoft.VisualBasic;

namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        #region Declaration
        /// <summary>
        /// Writer for every progress and error line these methods emit; each call passes a level
        /// constant plus the same SESSION_LOG and "S" trailing arguments.
        /// </summary>
        protected LogWriter log;
        #endregion

        /// <summary>
        /// Results land in fields rather than a return value. Extension rows (USER_TYPE and
        /// HKEY_CLASSES_ROOT) only count when AutoSelect is on, while wildcard rows always count.
        /// Each list is replaced only when its source string ends up non-empty, so a category with
        /// no rows leaves its list as it was.
        /// </summary>
        private void get_Other_Exclusions()
        {
            try
            {
                log.WriteLog("Process Other types...", LOG3, SESSION_LOG, "S");
                DataTable dtBackupSet = new DataTable();

                // Cleared first so that a repeat call does not stack the same patterns twice in
                // the list CheckGlobalFilters walks; the s-prefixed strings below are not reset
                // here and are appended to.
                arrWildCards.Clear();
                // SetNameID is joined into the SQL text; the three FilePath markers select the
                // extension and wildcard rows, and the ORDER BY fixes the order in which values
                // are appended below.
                string strSQLAdd = "SELECT ID, FilePath, FileName, FileExt, Type, Status FROM BackupSet WHERE SetNameID = " + BackupSet_Info.SetNameID + " AND (FilePath = 'USER_TYPE' Or FilePath = 'HKEY_CLASSES_ROOT' Or FilePath = 'WILDCARDS')  ORDER BY FilePath, FileName, FileExt, Type";
                // The null test below covers the case where no table comes back from get_Data.
                dtBackupSet = TeldeLioDAL.get_Data(strSQLAdd, "Others");

                // AutoSelect and OverrideAS are only reported here; AutoSelect itself gates the
                // extension rows inside the loop, and OverrideAS is not acted on anywhere in this
                // method.
                if (BackupSet_Info.AutoSelect)
                {
                    log.WriteLog("AutoSelect : Enabled.", LOG0, SESSION_LOG, "S");
                    if (RKey.OverrideAS)
                        log.WriteLog("Override AutoSelect : Enabled.", LOG0, SESSION_LOG, "S");
                }

                // Rows are processed only when a table with at least one row came back; otherwise
                // the split steps below still run on whatever the strings already held.
                if (dtBackupSet != null && dtBackupSet.Rows.Count > 0)
                {
                    // Each row has its own try, so a bad row is logged and skipped while the
                    // remaining rows still load.
                    for (int i = 0; i < dtBackupSet.Rows.Count; i++)
                    {
                        try
                        {
                            if (Convert.ToString(dtBackupSet.Rows[i]["FilePath"]) == "USER_TYPE" || Convert.ToString(dtBackupSet.Rows[i]["FilePath"]) == "HKEY_CLASSES_ROOT")
                            {
                                // With AutoSelect off, extension rows are skipped entirely and
                                // both extension strings stay as they were.
                                if (BackupSet_Info.AutoSelect)
                                {
                                    // Status "2" sends the extension to the include string, and
                                    // any other status, including an empty one, sends it to the
                                    // exclude string. Example: rows doc (2), tmp (0) and bak (1)
                                    // give inclusions "doc" and exclusions "tmp bak".
                                    if (Convert.ToString(dtBackupSet.Rows[i]["Status"]) == "2")
                                    {
                                        // A space is the separator that Split(' ') relies on
                                        // later, so the first value gets no leading space.
                                        if (!string.IsNullOrEmpty(sFileInclusions))
                                            sFileInclusions += " ";
                                        sFileInclusions += Convert.ToString(dtBackupSet.Rows[i]["FileExt"]); ;
                                    }
                                    else
                                    {
                                        if (!string.IsNullOrEmpty(sFileExclusions))
                                            sFileExclusions += " ";
                                        sFileExclusions += Convert.ToString(dtBackupSet.Rows[i]["FileExt"]);
                                    }
                                }
                            }
                            else if (Convert.ToString(dtBackupSet.Rows[i]["FilePath"]) == "WILDCARDS")
                            {
                                // Every non-empty wildcard goes into arrWildCards trimmed and is
                                // also routed by its wrapper: %name% to the virtual string, ?name?
                                // to the folder string, and anything else to the file string.
                                string strWC = Convert.ToString(dtBackupSet.Rows[i]["FileName"]);
                                if (!string.IsNullOrEmpty(strWC))
                                {
                                    arrWildCards.Add(strWC.Trim());
                                    // Percent patterns are stored without their percent signs and
                                    // joined with '*'. For %Desktop% then %Temp%, the string
                                    // becomes Desktop*Temp and later splits into Desktop and Temp.
                                    if (strWC.StartsWith("%") && strWC.EndsWith("%"))
                                    {
                                        if (!string.IsNullOrEmpty(sWILDCARD_VIRTUAL))
                                            sWILDCARD_VIRTUAL += "*";
                                        sWILDCARD_VIRTUAL += strWC.Trim('%');
                                    }
                                    else if (strWC.StartsWith("?") && strWC.EndsWith("?"))
                                    {
                                        // Folder and file patterns keep their wrappers and are
                                        // joined with ':'. For example, ?temp? then ?cache? give
                                        // ?temp?:?cache?, which splits back into the two patterns.
                                        if (!string.IsNullOrEmpty(sWILDCARD_FOLDER))
                                            sWILDCARD_FOLDER += ":";
                                        sWILDCARD_FOLDER += strWC;
                                    }
                                    else
                                    {
                                        if (!string.IsNullOrEmpty(sWILDCARD_FILE))
                                            sWILDCARD_FILE += ":";
                                        sWILDCARD_FILE += strWC;
                                    }
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            log.WriteLog("Error - " + ex.Message, LOG3, SESSION_LOG, "S");
                        }
                    }
                }

                // Each split runs only when its string has content, so an empty category keeps its
                // existing list instead of getting a one-item list holding an empty string.
                if (!string.IsNullOrEmpty(sFileInclusions))
                    lstFileInclusions = sFileInclusions.Split(' ').ToList();

                if (!string.IsNullOrEmpty(sFileExclusions))
                    lstFileExclusions = sFileExclusions.Split(' ').ToList();

                if (!string.IsNullOrEmpty(sWILDCARD_FILE))
                    lstWILDCARD_FILE = sWILDCARD_FILE.Split(':').ToList();

                if (!string.IsNullOrEmpty(sWILDCARD_FOLDER))
                    lstWILDCARD_FOLDER = sWILDCARD_FOLDER.Split(':').ToList();

                if (!string.IsNullOrEmpty(sWILDCARD_VIRTUAL))
                    lstWILDCARD_VIRTUAL = sWILDCARD_VIRTUAL.Split('*').ToList();

                log.WriteLog("Prepared Other types list.", LOG3, SESSION_LOG, "S");

                // Dispose errors are ignored; by this point the lists already hold everything the
                // table supplied.
                try { dtBackupSet.Dispose(); }
                catch (Exception) { };
                dtBackupSet = null;

            }
            catch (Exception Excp6)
            { log.WriteLog("Error - " + Excp6.Message, LOG3, SESSION_LOG, "S"); }
        }

        /// <summary>
        /// Returns true as soon as any pattern in arrWildCards matches the path, trying each
        /// pattern against a fixed sequence of shapes. All comparisons are case-insensitive, and
        /// positions come from the 1-based VB Strings helpers. One pattern can pass several shape
        /// tests, and the first match wins, so earlier shapes take precedence. An exception while
        /// testing is logged and reported as no match.
        /// </summary>
        private bool CheckGlobalFilters(string filename)
        {
            bool FilterFlag = false;
            try
            {
                foreach (string strPattern in arrWildCards)
                {
                    // *text* with no dot after the first star: the inner text, e.g. abc from
                    // *abc*, must appear somewhere in the name returned by FileNameOnly.
                    if (Strings.Left(strPattern, 1) == "*" && Strings.Right(strPattern, 1) == "*" && Strings.Mid(strPattern, 2, 1) != ".")
                    {
                        string strname = Strings.Mid(strPattern, 2, strPattern.Length - 2);
                        if (Strings.InStr(Strings.LCase(FileNameOnly(filename)), Strings.LCase(strname), Microsoft.VisualBasic.CompareMethod.Text) > 0)
                        {
                            FilterFlag = true;
                            return FilterFlag;
                        }

                    }

                    // *.text* form: Mid from position 3 drops the star and dot, and the length
                    // len-3 drops the closing star. So *.tm* yields tm, which must occur inside
                    // FileExtOnly's result.
                    if (Strings.Left(strPattern, 1) == "*" && Strings.Right(strPattern, 1) == "*" && Strings.Mid(strPattern, 2, 1) == ".")
                    {
                        string strname = Strings.Mid(strPattern, 3, strPattern.Length - 3);
                        if (Strings.InStr(Strings.LCase(FileExtOnly(filename)), Strings.LCase(strname), Microsoft.VisualBasic.CompareMethod.Text) > 0)
                        {
                            FilterFlag = true;
                            return FilterFlag;
                        }
                    }

                    // *.ext form: Mid from position 3 for len-2 characters takes exactly the rest,
                    // so *.txt yields txt for an exact comparison with FileExtensionOnly.
                    if (Strings.Left(strPattern, 2) == "*.")
                    {
                        string strExtension = Strings.Mid(strPattern, 3, strPattern.Length - 2);
                        if (Strings.LCase(FileExtensionOnly(filename)) == Strings.LCase(strExtension))
                        {
                            FilterFlag = true;
                            return FilterFlag;
                        }
                    }

                    // Leading star: the rest of the pattern must end the file name, so *backup
                    // matches mybackup. When the name is shorter than strname, Right returns the
                    // whole name, which then cannot be equal.
                    if (Strings.Left(strPattern, 1) == "*")
                    {
                        string strname = Strings.Mid(strPattern, 2, strPattern.Length - 1);
                        if (Strings.LCase(Strings.Right(FileNameOnly(filename), strname.Length)) == Strings.LCase(strname))
                        {
                            FilterFlag = true;
                            return FilterFlag;
                        }
                    }

                    // Trailing star: prefix test, so temp* gives temp and matches a file named
                    // tempfile.dat.
                    if (Strings.Right(strPattern, 1) == "*")
                    {
                        string strname = Strings.Left(strPattern, strPattern.Length - 1);
                        if (Strings.LCase(Strings.Left(FileNameOnly(filename), strname.Length)) == Strings.LCase(strname))
                        {
                            FilterFlag = true;
                            return FilterFlag;
                        }
                    }

                    // %name% is resolved through GetSpecialFolderPath, with Mid(2, len-2)
                    // stripping both percent signs, e.g. %Desktop% to Desktop. An empty result
                    // skips the test; otherwise the full path must contain the resolved folder.
                    if (Strings.Left(strPattern, 1) == "%")
                    {
                        string strFolder = Strings.Mid(strPattern, 2, strPattern.Length - 2);
                        string strPath = GetSpecialFolderPath(strFolder);

                        if (strPath != "")
                        {
                            if (Strings.InStr(Strings.LCase(filename), Strings.LCase(strPath), Microsoft.VisualBasic.CompareMethod.Text) > 0)
                            {
                                FilterFlag = true;
                                return FilterFlag;
                            }
                        }
                    }

                    // ?name? patterns test folders. Without a star inside, a name holding a
                    // backslash is matched as a substring of the whole path, e.g. ?Users\Public?
                    // matches any path containing Users\Public, while a plain name must equal one
                    // whole segment of the file's directory.
                    if (Strings.Left(strPattern, 1) == "?" && Strings.Right(strPattern, 1) == "?")
                    {
                        string strname = Strings.Mid(strPattern, 2, strPattern.Length - 2);

                        if (Strings.InStr(strname, "*", Microsoft.VisualBasic.CompareMethod.Text) == 0)
                        {
                            if (Strings.InStr(strname, @"\", Microsoft.VisualBasic.CompareMethod.Text) > 0)
                            {
                                string strFolder = Strings.Mid(strPattern, 2, strPattern.Length - 2);

                                if (Strings.InStr(Strings.LCase(filename), Strings.LCase(strFolder), Microsoft.VisualBasic.CompareMethod.Text) > 0)
                                {
                                    FilterFlag = true;
                                    return FilterFlag;
                                }
                            }
                            else
                            {
                                string folder = Strings.Mid(strPattern, 2, strPattern.Length - 2);
                                // FileInfo only parses the path here. The directory is split on
                                // backslashes so that each segment, such as C:, Users and temp in
                                // C:\Users\temp, is compared on its own.
                                System.IO.FileInfo objFileInfo = new System.IO.FileInfo(filename);
                                string sFolder = objFileInfo.DirectoryName;
                                string[] subfolder = Strings.Split(sFolder, @"\", -1, Microsoft.VisualBasic.CompareMethod.Text);
                                foreach (string partPath in subfolder)
                                {
                                    if (Strings.LCase(partPath) == Strings.LCase(folder))
                                    {
                                        FilterFlag = true;
                                        return FilterFlag;
                                    }
                                }
                            }
                        }

                        // ?name*? form: strname is name*, and Mid(2, len-3) drops the opening
                        // question mark and the closing star pair, e.g. ?temp*? gives temp. Any
                        // directory segment starting with it matches.
                        if (Strings.Left(strname, 1) != "*" && Strings.Right(strname, 1) == "*")
                        {
                            string folder = Strings.Mid(strPattern, 2, strPattern.Length - 3);
                            System.IO.FileInfo objFileInfo = new System.IO.FileInfo(filename);
                            string sFolder = objFileInfo.DirectoryName;
                            string[] subfolder = Strings.Split(sFolder, @"\", -1, Microsoft.VisualBasic.CompareMethod.Text);
                            foreach (string partPath in subfolder)
                            {
                                if (Strings.LCase(Strings.Left(partPath, folder.Length)) == Strings.LCase(folder))
                                {
                                    FilterFlag = true;
                                    return FilterFlag;
                                }
                            }
                        }

                        // ?*name*? form: Mid(3, len-4) strips ?* and *?, e.g. ?*cache*? gives
                        // cache, which may appear anywhere inside a segment.
                        if (Strings.Left(strname, 1) == "*" && Strings.Right(strname, 1) == "*")
                        {
                            string folder = Strings.Mid(strPattern, 3, strPattern.Length - 4);
                            System.IO.FileInfo objFileInfo = new System.IO.FileInfo(filename);
                            string sFolder = objFileInfo.DirectoryName;
                            string[] subfolder = Strings.Split(sFolder, @"\", -1, Microsoft.VisualBasic.CompareMethod.Text);
                            foreach (string partPath in subfolder)
                            {
                                if (Strings.InStr(Strings.LCase(partPath), Strings.LCase(folder), Microsoft.VisualBasic.CompareMethod.Text) > 0)
                                {
                                    FilterFlag = true;
                                    return FilterFlag;
                                }
                            }
                        }

                        // ?*name? form: Mid(3, len-3) strips the leading ?* and trailing ?, e.g.
                        // ?*bak? gives bak, which must end a segment such as oldbak.
                        if (Strings.Left(strname, 1) == "*" && Strings.Right(strname, 1) != "*")
                        {
                            string folder = Strings.Mid(strPattern, 3, strPattern.Length - 3);
                            System.IO.FileInfo objFileInfo = new System.IO.FileInfo(filename);
                            string sFolder = objFileInfo.DirectoryName;
                            string[] subfolder = Strings.Split(sFolder, @"\", -1, Microsoft.VisualBasic.CompareMethod.Text);
                            foreach (string partPath in subfolder)
                            {
                                if (Strings.LCase(Strings.Right(partPath, folder.Length)) == Strings.LCase(folder))
                                {
                                    FilterFlag = true;
                                    return FilterFlag;
                                }
                            }
                        }
                    }
                    else
                    {
                        // A pattern not wrapped in question marks that got this far without a
                        // match, including the star and percent shapes above, is finally tried as
                        // a plain substring of the full path. So a bare entry like node_modules
                        // matches wherever it appears.
                        if (Strings.InStr(Strings.LCase(filename), Strings.LCase(strPattern), Microsoft.VisualBasic.CompareMethod.Text) > 0)
                        {
                            FilterFlag = true;
                            return FilterFlag;
                        }
                    }
                }

                return FilterFlag;
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(CheckGlobalFilters) - " + ex.Message, LOG3, SESSION_LOG, "S");
                return false;
            }

        }

        /// <summary>
        /// Returns false for every file name; the argument is not read.
        /// </summary>
        public bool checkPluginExt(string filename)
        {
            return false;
        }

        #region ' ===================  Catalog Database insertion method ===================

        /// <summary>
        /// Writes one catalog row per entry of lstFinalList into strTableName on the transaction
        /// database, first calling gen_Trans_DB when the shared counters reach a threshold.
        /// Counter.Files_Inserted, Bytes_Inserted and Files_Inserted_Excp carry across calls and
        /// drive both that decision and the sub-folder rotation, so they must hold the running
        /// totals of earlier batches.
        /// </summary>
        private void Append_Catalog_OLD()
        {
            try
            {

                // The threshold check runs once per call, before the batch, and the else-if chain
                // calls gen_Trans_DB at most once. It fires when nothing has been inserted yet,
                // when Files_Inserted or the total including failures is a multiple of
                // iTrans_DB_Rec_Count, or when that total equals one of the listed values.
                // Example: with iTrans_DB_Rec_Count 5000, totals 1000 and 5000 trigger but 4000
                // does not.
                if (Counter.Bytes_Inserted == 0)
                {
                    gen_Trans_DB();
                }
                else if (Counter.Files_Inserted % iTrans_DB_Rec_Count == 0)
                {
                    gen_Trans_DB();
                }
                else if ((Counter.Files_Inserted + Counter.Files_Inserted_Excp) % iTrans_DB_Rec_Count == 0)
                {
                    gen_Trans_DB();
                }
                else if ((Counter.Files_Inserted + Counter.Files_Inserted_Excp) == 1000)
                {

                    gen_Trans_DB();
                }
                else if ((Counter.Files_Inserted + Counter.Files_Inserted_Excp) == 6000)
                {
                    gen_Trans_DB();
                }
                else if ((Counter.Files_Inserted + Counter.Files_Inserted_Excp) == 16000)
                {
                    gen_Trans_DB();
                }
                else if ((Counter.Files_Inserted + Counter.Files_Inserted_Excp) == 36000)
                {
                    gen_Trans_DB();
                }
                else if ((Counter.Files_Inserted + Counter.Files_Inserted_Excp) == 66000)
                {
                    gen_Trans_DB();
                }

                // One connection serves the whole batch, and the finally below closes it even if
                // the loop throws.
                using (OleDbConnection oConnection = new OleDbConnection(DBConn.ConnString_TransDB))
                {
                    // OleDb binds parameters by position, not by name, so the AddWithValue calls
                    // below must stay in the same order as this VALUES list.
                    string sqlQuery = "INSERT INTO " + strTableName + "(DateStamp, SetNameID, Extension, [File], Attributes, [Filename], StoreName, OrigSize, EncryptMethod,  BackupLocation, ModifiedDate, ProcessStage, SubFolder, Patch, FullPFolder, StoreMethod, DependentFolder, DependentSN)  VALUES (@DateStamp, @SetNameID, @Extension, @File, @Attributes, @Filename, @StoreName, @OrigSize, @EncryptMethod,  @BackupLocation, @ModifiedDate, @ProcessStage, @SubFolder, @Patch, @FullPFolder, @StoreMethod, @DependentFolder, @DependentSN)";
                    oConnection.Open();
                    try
                    {
                        try
                        {
                            // Each entry gets its own command, so parameters start empty. A
                            // failing entry is counted in Files_Inserted_Excp, and the loop moves
                            // on to the next one.
                            for (int i = 0; i < lstFinalList.Count; i++)
                            {
                                using (OleDbCommand oCommand = new OleDbCommand(sqlQuery, oConnection))
                                {
                                    try
                                    {

                                        // Sub-folder rotation: whenever Files_Inserted is a
                                        // multiple of intScanSize, intIncCount advances, and once
                                        // it is above zero at a later multiple, IncrementFolder
                                        // moves Next_SubFolder. Example with intScanSize 500 and
                                        // intIncCount at 0: at 0 files the count becomes 1 without
                                        // rotating, and at 500 the folder rotates and the count
                                        // becomes 2.
                                        if (Counter.Files_Inserted % intScanSize == 0)
                                        {
                                            if (Counter.Files_Inserted != 0)
                                            {
                                                if (intIncCount > 0)
                                                {
                                                    IncrementFolder(BackupSet_Info.Next_SubFolder, true);
                                                    log.WriteLog("Reset SubFolder - " + BackupSet_Info.Next_SubFolder.ToString(), LOG0, SESSION_LOG, "S");
                                                }
                                                intIncCount++;
                                            }
                                            else
                                            {
                                                intIncCount++;
                                            }
                                        }

                                        // @File gets this path upper-cased, while @Filename keeps
                                        // the original casing.
                                        string sPath = lstFinalList[i].Filepath.ToString();

                                        oCommand.Parameters.AddWithValue("@DateStamp", System.DateTime.Now.ToString());
                                        oCommand.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                        oCommand.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                        oCommand.Parameters.AddWithValue("@File", sPath.ToUpper());
                                        oCommand.Parameters.AddWithValue("@Attributes", Preferences.EncryptPW.ToString());
                                        oCommand.Parameters.AddWithValue("@Filename", lstFinalList[i].Filepath.ToString());

                                        try
                                        {
                                            GenerateStoreName generateStoreName = new GenerateStoreName();
                                            // The sequence number passed is Files_Inserted + 1,
                                            // the position this row takes once the insert below
                                            // succeeds.
                                            string strStoreName = generateStoreName.StoreNameCreate(sPath, BackupSet_Info.Next_Extension.ToUpper(), Counter.Files_Inserted + 1, BackupSet_Info.BackupType, 0, "File");
                                            oCommand.Parameters.AddWithValue("@StoreName", strStoreName);

                                            oCommand.Parameters.AddWithValue("@OrigSize", lstFinalList[i].FileSize);
                                            oCommand.Parameters.AddWithValue("@EncryptMethod", Sch_Prop.EncryptMethod);
                                            oCommand.Parameters.AddWithValue("@BackupLocation", Sch_Prop.BackupLocation);
                                            oCommand.Parameters.AddWithValue("@ModifiedDate", lstFinalList[i].ModifiedDate.ToString());
                                            // Every row is written with ProcessStage "0", Patch 0,
                                            // StoreMethod 1, FullPFolder "Full" and empty
                                            // dependency fields. SubFolder is the current
                                            // Next_SubFolder with a leading slash.
                                            oCommand.Parameters.AddWithValue("@ProcessStage", "0");
                                            oCommand.Parameters.AddWithValue("@SubFolder", "/" + BackupSet_Info.Next_SubFolder);
                                            oCommand.Parameters.AddWithValue("@Patch", 0);
                                            oCommand.Parameters.AddWithValue("@FullPFolder", "Full");
                                            oCommand.Parameters.AddWithValue("@StoreMethod", 1);
                                            oCommand.Parameters.AddWithValue("@DependentFolder", "");
                                            oCommand.Parameters.AddWithValue("@DependentSN", "");
                                            oCommand.ExecuteNonQuery();

                                            // The counters only move after ExecuteNonQuery
                                            // returns. A failed insert adds to Files_Inserted_Excp
                                            // instead, and its bytes are not counted.
                                            Counter.Files_Inserted++;
                                            Counter.Bytes_Inserted += lstFinalList[i].FileSize;
                                        }
                                        catch (Exception Excp7)
                                        {
                                            log.WriteLog("Error(Append_Catalog) - " + Excp7.Message, LOG3, SESSION_LOG, "S");
                                            Counter.Files_Inserted_Excp++;
                                        }

                                        oCommand.Dispose();



                                    }
                                    catch (Exception Excp8)
                                    {
                                        log.WriteLog("Error(Append_Catalog) - " + Excp8.Message, LOG3, SESSION_LOG, "S");
                                        Counter.Files_Inserted_Excp++;
                                    }
                                }
                            }
                        }
                        catch (Exception)
                        { /* Do Nothing */ }
                    }
                    finally
                    {
                        oConnection.Close();
                        oConnection.Dispose();
                    }
                }
            }
            catch (Exception Excp8)
            {
                // A failure outside the per-entry handlers, such as opening the connection or the
                // threshold arithmetic, counts as a single failed file even though the whole batch
                // was skipped.
                log.WriteLog("Error(Append_Catalog) - " + Excp8.Message, LOG3, SESSION_LOG, "S");
                Counter.Files_Inserted_Excp++;
            }



        }

        /// <summary>
        /// Writes one BackupAudit row with Status 1 for the current set and extension, using OleDb
        /// for the Access database type and SqlClient otherwise. Success sets bSetAudit; a failure
        /// is logged and leaves it unchanged.
        /// </summary>
        private void set_Backup_Audit()
        {
            try
            {
                string sqlQuery = "INSERT INTO [BackupAudit](SetNameID, [Extension], [Status], Attributes, SubFolder, StartTimeStamp, [DateStamp])  VALUES (@SetNameID, @Extension, @Status, @Attributes, @SubFolder, @StartTimeStamp, @DateStamp)";

                log.WriteLog("Calling set_Backup_Audit()...", LOG3, SESSION_LOG, "S");

                // DB_Type picks the provider; any value other than Access2K3DB falls through to
                // the SqlClient branch.
                if (DBConn.DB_Type == (int)DBTypes.Access2K3DB) //Native MS Office Access DB 
                {
                    using (OleDbConnection oConnection = new OleDbConnection(DBConn.ConnectionString))
                    {
                        oConnection.Open();
                        try
                        {
                            try
                            {
                                using (OleDbCommand oCommand = new OleDbCommand(sqlQuery, oConnection))
                                {
                                    try
                                    {
                                        // These follow the VALUES order, which OleDb depends on
                                        // because it binds parameters by position.
                                        oCommand.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                        oCommand.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                        oCommand.Parameters.AddWithValue("@Status", 1);
                                        oCommand.Parameters.AddWithValue("@Attributes", Preferences.EncryptPW.ToString());
                                        oCommand.Parameters.AddWithValue("@SubFolder", "/" + BackupSet_Info.Next_Extension);
                                        oCommand.Parameters.AddWithValue("@StartTimeStamp", System.DateTime.Now.ToString());
                                        oCommand.Parameters.AddWithValue("@DateStamp", System.DateTime.Now.ToString());
                                        oCommand.ExecuteNonQuery();

                                        // Only this OleDb branch also sets
                                        // BackupSet_Info.BackupAudit; the SqlClient branch sets
                                        // bSetAudit alone.
                                        BackupSet_Info.BackupAudit = true;
                                        bSetAudit = true;
                                    }
                                    catch (Exception Excp9)
                                    {
                                        log.WriteLog("Error(set_Backup_Audit) - " + Excp9.Message, LOG3, SESSION_LOG, "S");
                                    }
                                    oCommand.Dispose();
                                }
                            }
                            catch (Exception) { }
                        }
                        finally
                        {
                            oConnection.Close();
                            oConnection.Dispose();
                        }
                    }
                }
                else //MSSql DB
                {
                    using (SqlConnection oConnection = new SqlConnection(DBConn.ConnectionString))
                    {
                        oConnection.Open();
                        try
                        {
                            using (SqlCommand oCommand = new SqlCommand(sqlQuery, oConnection))
                            {
                                try
                                {

                                    // SqlClient matches these parameters by name, so their order
                                    // is not significant here, unlike in the OleDb branch.
                                    oCommand.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                    oCommand.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                    oCommand.Parameters.AddWithValue("@Status", 1);
                                    oCommand.Parameters.AddWithValue("@Attributes", Preferences.EncryptPW.ToString());
                                    oCommand.Parameters.AddWithValue("@SubFolder", "/" + BackupSet_Info.Next_Extension);
                                    // SQL Server receives the timestamps as DateTime values,
                                    // while the OleDb path uses the current culture's default
                                    // DateTime text.
                                    oCommand.Parameters.AddWithValue("@StartTimeStamp", System.DateTime.Now);
                                    oCommand.Parameters.AddWithValue("@DateStamp", System.DateTime.Now);
                                    oCommand.ExecuteNonQuery();
                                    bSetAudit = true;
                                }
                                catch (Exception Excp9)
                                {
                                    log.WriteLog("Error - " + Excp9.Message, LOG3, SESSION_LOG, "S");
                                }
                                oCommand.Dispose();
                            }
                        }
                        catch (Exception) { }
                        finally
                        {
                            oConnection.Close();
                            oConnection.Dispose();
                        }
                    }
                }


            }
            catch (Exception Excp10)
            {
                log.WriteLog("Error - " + Excp10.Message, LOG3, SESSION_LOG, "S");
            }


        }
        #endregion
    }
}
