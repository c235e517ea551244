/*
 * Loads a backup set's settings and schedule from the catalog database (Access through OleDb or
 * SQL Server through SqlClient) into the form's shared state, picks the next backup subfolder and
 * appends selected files to a catalog table. get_Schedule_Info reads the Schedule row and
 * normalises the four-character BackupLocation flag string. From it, the method derives the
 * server, local, cloud and copy-to-disk flags, the prep-timer and catalog-table flags, and the log
 * path that later steps read. get_Next_SubFolder sets BackupSet_Info.Next_Extension and
 * Next_SubFolder, which Append_Catalog_SQL writes into every inserted row and gen_StoreName passes
 * on, so it has to run before either of them. Most methods catch exceptions and log or swallow
 * them rather than throw, so callers see failures only as unchanged state.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.Threading;
using System.Windows.Forms;

using VssLibrary;
using rbsstamina;
using Microsoft.Win32;
using System.Security;
using RBSysLibNet82;
using Delimon.Win32.IO;
using Microsoft.Experimental.IO;
using Microsoft.VisualBasic;
using System.Runtime.CompilerServices;

namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {

        #region Access DB

        //-------------------------------------------------
        //Function For Loading Backup Set Info
        //-------------------------------------------------
        private void BindBackupSets_OLDB()
        {
            // Any exception that escapes the inner handling, including a failed Open, is swallowed
            // here with no log entry, so BackupSet_Info keeps whatever values it held before the
            // call.
            try
            {
                string sBackupSetQuery = "SELECT * FROM SetNames WHERE SetNameID = @SetNameID";
                using (OleDbConnection conn_SQLDB = new OleDbConnection(sConnString_AccessDB))
                {
                    OleDbCommand cmdSQLDB = new OleDbCommand(sBackupSetQuery, conn_SQLDB);
                    // OleDb binds parameters by position, not by name, so the "@SetNameID" name
                    // only has to line up with the single placeholder in the query.
                    cmdSQLDB.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                    conn_SQLDB.Open();
                    OleDbDataAdapter daSQLDB = new OleDbDataAdapter(cmdSQLDB);
                    try
                    {
                        // Fill adds the result as a "BackupSets" table, but the code below reads
                        // Tables[0], which is that table only while dsBackupSet starts out with no
                        // tables; the Tables.Clear further down keeps that true for the next call.
                        daSQLDB.Fill(dsBackupSet, "BackupSets");
                        // Only the first matching row is read; with zero rows BackupSet_Info is
                        // left as it was.
                        if (dsBackupSet != null && dsBackupSet.Tables[0].Rows.Count > 0)
                        {
                            BackupSet_Info.BackupSetName = Convert.ToString(dsBackupSet.Tables[0].Rows[0]["Name"]);
                            // Convert.ToInt16 and Convert.ToBoolean throw on a DBNull column,
                            // while Convert.ToString turns DBNull into an empty string, so a NULL
                            // BUType or AutoSelect stops the copy at that field and the catch
                            // below logs it, leaving the later fields unchanged.
                            BackupSet_Info.BackupType = Convert.ToInt16(dsBackupSet.Tables[0].Rows[0]["BUType"]);
                            BackupSet_Info.AutoSelect = Convert.ToBoolean(dsBackupSet.Tables[0].Rows[0]["AutoSelect"]);
                            BackupSet_Info.SQL_Instance = Convert.ToString(dsBackupSet.Tables[0].Rows[0]["SQLInstance"]);
                            BackupSet_Info.SQL_User = Convert.ToString(dsBackupSet.Tables[0].Rows[0]["SQLUser"]);
                            BackupSet_Info.SQL_Pass = Convert.ToString(dsBackupSet.Tables[0].Rows[0]["SQLPass"]);
                        }
                    }
                    catch (Exception ex)
                    {
                        log.WriteLog("Error - " + ex.Message, LOG3, SESSION_LOG, "S");
                    }
                    finally
                    {
                        // The finally disposes the command, adapter and connection even when Fill
                        // fails; the enclosing using disposes the connection again, which is
                        // harmless.
                        cmdSQLDB.Dispose();
                        daSQLDB.Dispose();
                        conn_SQLDB.Close();
                        conn_SQLDB.Dispose();
                    }
                    // Removing the filled table lets the next Fill into dsBackupSet land at index
                    // 0 again.
                    dsBackupSet.Tables.Clear();
                    try
                    {
                        dsBackupSet.Dispose();
                    }
                    catch (Exception) { }
                }
            }
            catch (Exception) { }
        }

        //-------------------------------------------------
        //Function For Loading Backup Set Info
        //-------------------------------------------------
        private void BindBackupSets_SQL()
        {
            try
            {
                string sBackupSetQuery = "SELECT * FROM SetNames WHERE SetNameID = @SetNameID";
                using (SqlConnection conn_SQLDB = new SqlConnection(sConnString_SQLDB))
                {
                    SqlCommand cmdSQLDB = new SqlCommand(sBackupSetQuery, conn_SQLDB);
                    // SqlClient binds parameters by name, so here the "@SetNameID" name must match
                    // the placeholder in the query text.
                    cmdSQLDB.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                    conn_SQLDB.Open();
                    SqlDataAdapter daSQLDB = new SqlDataAdapter(cmdSQLDB);
                    try
                    {
                        // As in the OleDb version, the filled table is read as Tables[0], which
                        // relies on dsBackupSet holding no earlier table.
                        daSQLDB.Fill(dsBackupSet, "BackupSets");
                        if (dsBackupSet != null && dsBackupSet.Tables[0].Rows.Count > 0)
                        {
                        }
                    }
                    catch (Exception ex)
                    {
                        log.WriteLog("Error - " + ex.Message, LOG3, SESSION_LOG, "S");
                    }
                    // The table is cleared and the adapter and connection released whether or not
                    // Fill succeeded, because the catch above does not rethrow.
                    dsBackupSet.Tables.Clear();
                    daSQLDB.Dispose();
                    conn_SQLDB.Close();
                    conn_SQLDB.Dispose();
                    try
                    {
                        dsBackupSet.Dispose();
                    }
                    catch (Exception) { }
                }
            }
            catch (Exception) { }
        }

        //-------------------------------------------------
        //Function of Schedule Information
        //-------------------------------------------------
        private void get_Schedule_Info()
        {
            // A failure anywhere in the method, including an Int16 overflow in a column
            // conversion, is logged by the outer catch and skips every step after the failing one.
            try
            {
                log.WriteLog("get_Schedule_Info() Begin", LOG3, SESSION_LOG, "S");
                log.WriteLog("get_Schedule_Info() BackupSet_Info.SetNameID : " + BackupSet_Info.SetNameID.ToString(), LOG3, SESSION_LOG, "S");
                System.Data.DataTable dtSchedule = new System.Data.DataTable();
                sQuery = "SELECT * FROM Schedule WHERE SetNameID = " + BackupSet_Info.SetNameID;
                log.WriteLog("get_Schedule_Info() sQuery : " + sQuery, LOG3, SESSION_LOG, "S");
                dtSchedule = TeldeLioDAL.get_Data(sQuery, "Schedule");
                // When get_Data returns null nothing is derived, so all the location, timer and
                // quota flags keep their previous values.
                if (dtSchedule != null)
                {
                    log.WriteLog("get_Schedule_Info() Found Schdule Info", LOG3, SESSION_LOG, "S");
                    if (dtSchedule.Rows.Count > 0)
                    {
                        log.WriteLog("get_Schedule_Info() SchduleInfo>0", LOG3, SESSION_LOG, "S");
                        // BackupLocation is a four-character flag string read by position below
                        // (server, local, cloud, copy to disk); a NULL column defaults to "1000",
                        // which is server only.
                        Sch_Prop.BackupLocation = (dtSchedule.Rows[0]["BackupLocation"] == System.DBNull.Value) ? "1000" : Convert.ToString(dtSchedule.Rows[0]["BackupLocation"]);
                        // An empty string or "0000" is also replaced by "1000", so a normalised
                        // schedule value always has at least the server position set.
                        if (string.IsNullOrEmpty(Sch_Prop.BackupLocation))
                        {
                            Sch_Prop.BackupLocation = "1000";
                        }
                        else if (Sch_Prop.BackupLocation == "0000")
                        {
                            Sch_Prop.BackupLocation = "1000";
                        }
                        // If both the server and copy-to-disk positions are "1", the last one is
                        // cleared, e.g. "1101" becomes "1100"; so a stored copy-to-disk flag only
                        // survives when the server position is "0".
                        if (!string.IsNullOrEmpty(Sch_Prop.BackupLocation) && Sch_Prop.BackupLocation.Length == 4 && Sch_Prop.BackupLocation.Substring(0, 1) == "1" && Sch_Prop.BackupLocation.Substring(3, 1) == "1")
                        {
                            Sch_Prop.BackupLocation = Sch_Prop.BackupLocation.Substring(0, 3) + "0";
                        }
                        // Each numeric column defaults to 0 when NULL; a stored value outside the
                        // Int16 range makes Convert.ToInt16 throw, which lands in the outer catch.
                        Sch_Prop.StoreMethod = Convert.ToInt16((dtSchedule.Rows[0]["StoreMethod"] != System.DBNull.Value ? Convert.ToInt16(dtSchedule.Rows[0]["StoreMethod"]) : 0));
                        Sch_Prop.EncryptMethod = Convert.ToInt16((dtSchedule.Rows[0]["EncryptMethod"] != System.DBNull.Value ? Convert.ToInt16(dtSchedule.Rows[0]["EncryptMethod"]) : 0));
                        Sch_Prop.FileSelection = Convert.ToInt16((dtSchedule.Rows[0]["FileSelection"] != System.DBNull.Value ? Convert.ToInt16(dtSchedule.Rows[0]["FileSelection"]) : 0));
                        Sch_Prop.Window = Convert.ToInt16((dtSchedule.Rows[0]["Window"] != System.DBNull.Value ? Convert.ToInt16(dtSchedule.Rows[0]["Window"]) : 0));
                        Sch_Prop.WinLogShut = Convert.ToInt16((dtSchedule.Rows[0]["Shutdown"] != System.DBNull.Value ? Convert.ToInt16(dtSchedule.Rows[0]["Shutdown"]) : 0));
                        // The registry-side encryption setting is kept in step with the schedule's
                        // EncryptMethod.
                        RKey.EncryptionMethod = Sch_Prop.EncryptMethod;

                        Sch_Prop.SizeLimitSessionQuota = Convert.ToInt16((dtSchedule.Rows[0]["SizeLimit"] != System.DBNull.Value ? Convert.ToInt16(dtSchedule.Rows[0]["SizeLimit"]) : 0));

                        // isKLV is true only when the Permanent column is non-NULL and true.
                        Sch_Prop.isKLV = ((dtSchedule.Rows[0]["Permanent"] != System.DBNull.Value) && Convert.ToBoolean(dtSchedule.Rows[0]["Permanent"]));
                        if (Sch_Prop.SizeLimitSessionQuota > 0)
                        {
                            // The quota is scaled by 1024*1024 and cut to 99%, e.g. a SizeLimit of
                            // 100 gives 103,809,024; a zero or negative limit leaves
                            // SessionQuotaLimit_99Percent at its previous value.
                            SessionQuotaLimit_99Percent = ((double)Sch_Prop.SizeLimitSessionQuota * 1024 * 1024 * 0.99);
                        }

                        try
                        {
                            log.WriteLog("get_Schedule_Info() Check BackupLocation for Resume : " + IsResumeLast.ToString(), LOG3, SESSION_LOG, "S");
                            // When resuming, the BLocation saved in the client folder's session
                            // ini replaces the schedule value. That replacement skips the "1000"
                            // defaults and the server/copy-to-disk rule above, so the resumed
                            // flags come from the ini as written.
                            if (IsResumeLast)
                            {
                                string SessionInfo_file_Path = AppendBS(gsClientPath) + "%session$info.ini";
                                if (System.IO.File.Exists(SessionInfo_file_Path))
                                {
                                    log.WriteLog("get_Schedule_Info() Check BackupLocation from sessioninfo : ", LOG3, SESSION_LOG, "S");
                                    INIFile s_objIni = new INIFile(AppendBS(gsClientPath) + "%session$info.ini");
                                    Sch_Prop.BackupLocation = s_objIni.IniReadValue("Session", "BLocation");
                                    log.WriteLog("get_Schedule_Info() Resume BackupLocation : " + Sch_Prop.BackupLocation.ToString(), LOG3, SESSION_LOG, "S");
                                }
                            }
                        }
                        catch (Exception) { }

                        log.WriteLog("get_Schedule_Info() Found Sch_Prop.BackupLocation : " + Sch_Prop.BackupLocation.ToString(), LOG3, SESSION_LOG, "S");

                        if (Sch_Prop.BackupLocation != null && Sch_Prop.BackupLocation != "") //it should not be null or empty
                        {
                            if (Sch_Prop.BackupLocation.Length == 4)
                            {
                                // Each position is tested on its own, so "1010" sets the server
                                // and cloud flags and clears local and copy-to-disk; only exactly
                                // four characters are parsed, and other lengths leave these flags
                                // as they were.
                                if (Sch_Prop.BackupLocation.Substring(0, 1) == "1") // Server
                                {
                                    Sch_Prop.bServer = true;
                                    IsServerBackup = true;
                                }
                                else
                                {
                                    Sch_Prop.bServer = false;
                                    IsServerBackup = false;
                                }

                                if (Sch_Prop.BackupLocation.Substring(1, 1) == "1") // Local
                                {
                                    Sch_Prop.bLocalMirror = true;
                                    IsLocalBackup = true;
                                }
                                else
                                {
                                    Sch_Prop.bLocalMirror = false;
                                    IsLocalBackup = false;
                                }

                                if (Sch_Prop.BackupLocation.Substring(2, 1) == "1") // Cloud
                                {
                                    Sch_Prop.bCloudService = true;
                                    IsCloudBackup = true;
                                }
                                else
                                {
                                    Sch_Prop.bCloudService = false;
                                    IsCloudBackup = false;
                                }

                                // Copy to disk clears the server flags but then writes "1" into
                                // the first position of the string, e.g. "0001" ends as "1001"
                                // with bServer false.
                                if (Sch_Prop.BackupLocation.Substring(3, 1) == "1") //Copy to Disk
                                {
                                    Sch_Prop.bCopy2Disk = true;
                                    IsC2D = true;

                                    // When bMillion is false, bMDBC2D is set, and on SQL Server
                                    // Express bSQLC2D and bPrepTmr are set as well.
                                    if (!bMillion)//If not BI then Check if C2D and set timer at end to make status 0
                                    {
                                        bMDBC2D = true;

                                        if (DBConn.DB_Type == (int)DATABASE_TYPE.SQL2005Express)
                                        {
                                            bSQLC2D = true;
                                            log.WriteLog("tmrPrep_Tick-Check bPrepTmr =True - 2", LOG3, SESSION_LOG, "P");
                                            bPrepTmr = true;
                                        }
                                    }

                                    Sch_Prop.bServer = false;
                                    IsServerBackup = false;
                                    Sch_Prop.BackupLocation = "1" + Sch_Prop.BackupLocation.Substring(1, 3);                                    
                                }
                                else
                                {
                                    Sch_Prop.bCopy2Disk = false;
                                    IsC2D = false;
                                }

                                try
                                {
                                    // A C2D.ini file in the database folder forces copy to disk
                                    // for this run whatever the schedule column says. It sets the
                                    // last position to "1" without touching the first, e.g. "1100"
                                    // becomes "1101". It then deletes the file so later runs go
                                    // back to the schedule value; if the delete fails, the error
                                    // is logged and the flags stay set.
                                    string C2DIniFile = AppendBS(DBConn.DB_Path) + "C2D.ini";
                                    if (System.IO.File.Exists(C2DIniFile))
                                    {
                                        log.WriteLog("C2D ini Exist", LOG0, SESSION_LOG, "S");
                                        Sch_Prop.bCopy2Disk = true;
                                        IsC2D = true;
                                        if (!bMillion) //If not BI then Check if C2D and set timer at end to make status 0
                                        {
                                            bMDBC2D = true;
                                            if (DBConn.DB_Type == (int)DATABASE_TYPE.SQL2005Express)
                                            {
                                                bSQLC2D = true;
                                                bPrepTmr = true;
                                            }                                            
                                        }

                                        Sch_Prop.bServer = false;
                                        IsServerBackup = false;
                                        Sch_Prop.BackupLocation = Sch_Prop.BackupLocation.Substring(0, 3) + "1";
                                        log.WriteLog("C2D ini Delete - Start", LOG3, SESSION_LOG, "S");
                                        log.WriteLog("C2D ini Delete - Path: " + C2DIniFile, LOG3, SESSION_LOG, "S");
                                        System.IO.File.Delete(C2DIniFile);
                                        log.WriteLog("C2D ini Delete - End", LOG3, SESSION_LOG, "S");
                                    }
                                }
                                catch (Exception ex)
                                {
                                    log.WriteLog("C2D ini Delete - Error: " + ex.ToString(), LOG0, SESSION_LOG, "S");
                                }
                            }
                            // This runs for any non-empty BackupLocation, whatever its length. On
                            // SQL Server Express, bCatalogTemp is false and Append_Catalog_SQL
                            // keeps its current table name; on Access, bCatalogTemp is true and
                            // rows go to Catalog_Temp. Other database types leave bCatalogTemp
                            // unchanged.
                            if (DBConn.DB_Type == (int)DATABASE_TYPE.SQL2005Express)
                            {
                                log.WriteLog("tmrPrep_Tick-Check bPrepTmr =True - 3", LOG3, SESSION_LOG, "P");
                                bPrepTmr = true;
                                bCatalogTemp = false;
                            }
                            else if (DBConn.DB_Type == (int)DATABASE_TYPE.AccessDB)
                            {
                                bCatalogTemp = true;
                            }
                        }
                        log.WriteLog("get_Schedule_Info() Final BackupLocation : " + Sch_Prop.BackupLocation.ToString(), LOG3, SESSION_LOG, "S");
                        // A resumed session clears bPrepTmr, overriding any true value set above,
                        // and points the backup log at the pre-backup log file, in RKey.LOGFolder
                        // when one is set or in the database folder otherwise.
                        if (IsResumeLast)
                        {
                            bPrepTmr = false;

                            if (string.IsNullOrEmpty(RKey.LOGFolder))
                            {
                                LogWriter.BACKUP_LOG_PATH = AppendBS(DBConn.DB_Path) + RKey.PreBackupLog;
                            }
                            else
                            {
                                LogWriter.BACKUP_LOG_PATH = AppendBS(RKey.LOGFolder) + RKey.PreBackupLog;
                            }
                        }
                        else
                        {
                                log.WriteLog("tmrPrep_Tick-Check bPrepTmr =True - 4", LOG3, SESSION_LOG, "P");
                                // A fresh session always turns bPrepTmr on, whatever the branches
                                // above decided.
                                bPrepTmr = true;
                        }

                        // The patch settings default to 0 when NULL and, with FileSelection, are
                        // copied into BackupAudit for later audit writes.
                        Sch_Prop.PatchThreshold = Convert.ToInt16((dtSchedule.Rows[0]["PatchThreshold"] != System.DBNull.Value ? Convert.ToInt16(dtSchedule.Rows[0]["PatchThreshold"]) : 0));
                        Sch_Prop.PatchNumber = Convert.ToInt16((dtSchedule.Rows[0]["PatchNumber"] != System.DBNull.Value ? Convert.ToInt16(dtSchedule.Rows[0]["PatchNumber"]) : 0));
                        Sch_Prop.PatchMode = Convert.ToInt16((dtSchedule.Rows[0]["PatchMode"] != System.DBNull.Value ? Convert.ToInt16(dtSchedule.Rows[0]["PatchMode"]) : 0));
                        BackupAudit.FileSelection = Sch_Prop.FileSelection;
                        BackupAudit.PatchNumber = Sch_Prop.PatchNumber;
                        BackupAudit.PatchThreshold = Sch_Prop.PatchThreshold;


                        //if local backup then clear the temp space threshold
                        if (!IsServerBackup)
                        {
                            // IsServerBackup here is the value after the copy-to-disk handling, so
                            // a copy-to-disk run also gets a zero temp-space threshold and a
                            // stopped temp-directory timer.
                            BackupSetUp_INI_Info.TempSpaceThreshold_Bytes = 0;
                            tmrCheckTempDirectory.Enabled = false;

                        }

                        if (BackupSet_Info.BMR)
                        {
                            // A BMR backup set clears the threshold and stops the timer whatever
                            // its location flags are.
                            BackupSetUp_INI_Info.TempSpaceThreshold_Bytes = 0;
                            tmrCheckTempDirectory.Enabled = false;
                        }

                    } //if (dtSchedule.Rows.Count > 0)
                    else
                    {
                        log.WriteLog("get_Schedule_Info() SchduleInfo<=0", LOG3, SESSION_LOG, "S");
                    }
                } //if (dtSchedule != null)
                else
                {
                    log.WriteLog("get_Schedule_Info() Schdule Info not found", LOG3, SESSION_LOG, "S");
                }
                try
                {
                    // If get_Data returned null, this Dispose throws and the empty catch swallows
                    // it.
                    dtSchedule.Dispose();
                }
                catch (Exception) { }
            }
            catch (Exception ex)
            {
                log.WriteLog("Error(get_Schedule_Info) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        //-------------------------------------------------
        //Function To get Next SubFolder
        //-------------------------------------------------
        private void get_Next_SubFolder()
        {
            try
            {
                System.Data.DataTable dtBackupAudit = new System.Data.DataTable();
                string query = "";
                // Access orders the extensions as hexadecimal numbers through Clng('&H' & ...),
                // while SQL Server orders them as text. The two can disagree when lengths differ:
                // "100" (256) ranks above "1F" (31) in Access but below it as text.
                if (DBConn.DB_Type == (int)DATABASE_TYPE.AccessDB)
                {
                    // The 'x01' extension is left out of both queries, so it is never chosen as
                    // the previous subfolder.
                    query = "SELECT Top 1 [Extension] From BackupAudit WHERE [Extension] <>'x01' ORDER BY Clng('&H' & [Extension]) DESC";
                }
                else
                {
                    query = "SELECT Top 1 [Extension] From BackupAudit WHERE [Extension] <>'x01' ORDER BY [Extension] DESC";
                }
                log.WriteLog("get_Next_SubFolder - Query = " + query, LOG3, SESSION_LOG, "S");
                dtBackupAudit = TeldeLioDAL.get_Data(query, "BackupAudit");
                if (dtBackupAudit != null)
                {
                    log.WriteLog("get_Next_SubFolder - dtBackupAudit Not null", LOG3, SESSION_LOG, "S");
                    if (dtBackupAudit.Rows.Count > 0)
                    {
                        log.WriteLog("get_Next_SubFolder - dtBackupAudit.Rows.Count > 0 = True", LOG3, SESSION_LOG, "S");
                        // The top extension becomes Prev_SubFolder, and GetNextExt derives the
                        // next one from it; a NULL or empty extension converts to "" and leaves
                        // both Next values unchanged.
                        BackupSet_Info.Prev_SubFolder = Convert.ToString(dtBackupAudit.Rows[0]["Extension"]);
                        log.WriteLog("get_Next_SubFolder - BackupSet_Info.Prev_SubFolder: " + BackupSet_Info.Prev_SubFolder.ToString(), LOG3, SESSION_LOG, "S");
                        if (!string.IsNullOrEmpty(BackupSet_Info.Prev_SubFolder))
                        {
                            GenerateStoreName objExt = new GenerateStoreName();
                            BackupSet_Info.Next_Extension = objExt.GetNextExt(BackupSet_Info.Prev_SubFolder);
                            log.WriteLog("get_Next_SubFolder - BackupSet_Info.Next_Extension: " + BackupSet_Info.Next_Extension.ToString(), LOG3, SESSION_LOG, "S");
                            BackupSet_Info.Next_SubFolder = BackupSet_Info.Next_Extension;
                        }
                    }
                    else
                    {
                        // With no audit rows, numbering starts at "001", which Append_Catalog_SQL
                        // then stores as SubFolder "/001".
                        BackupSet_Info.Next_Extension = "001";
                        BackupSet_Info.Next_SubFolder = BackupSet_Info.Next_Extension;
                        log.WriteLog("get_Next_SubFolder - BackupSet_Info.Next_Extension[1]: " + BackupSet_Info.Next_Extension.ToString(), LOG3, SESSION_LOG, "S");
                    }
                }
                try
                {
                    // When get_Data returned null, neither Next value is touched, and this Dispose
                    // throws into the empty catch.
                    dtBackupAudit.Dispose();
                }
                catch (Exception) { }
            }
            catch (Exception ex)
            {
                log.WriteLog("Error(get_Next_SubFolder) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        //-------------------------------------------------
        //Function To Determine Elapse Time
        //-------------------------------------------------
        public string getFormattedTimeFromMilliSecond(TimeSpan t)
        {

            // Only the Hours, Minutes and Seconds components are formatted, so days and
            // milliseconds are dropped, e.g. 1 day 2:03:04.5 gives "(02:03:04sec)".
            return string.Format("({0:D2}:{1:D2}:{2:D2}sec)", t.Hours, t.Minutes, t.Seconds);

        }
        #endregion

        #region MDB

        //-------------------------------------------------
        //Function To get Data
        //-------------------------------------------------
        private System.Data.DataTable getData_OLDB(string sQuery, string tblName)
        {
            // The DataSet is created outside the try so the outer catch can still return dt, which
            // stays null unless a table was found.
            System.Data.DataSet ds = new System.Data.DataSet();
            System.Data.DataTable dt = null;
            try
            {
                using (OleDbConnection conn_MDB = new OleDbConnection(sConnString_AccessDB))
                {
                    OleDbCommand cmdMDB = new OleDbCommand(sQuery, conn_MDB);
                    conn_MDB.Open();
                    OleDbDataAdapter daMDB = new OleDbDataAdapter(cmdMDB);
                    try
                    {
                        // A failed Fill is logged and not rethrown, so the method goes on and
                        // returns whatever table, if any, the DataSet holds.
                        daMDB.Fill(ds, tblName);
                    }
                    catch (Exception ex)
                    {
                        log.WriteLog("Error - " + ex.Message, LOG0, SESSION_LOG, "S");
                    }
                    finally
                    {
                        cmdMDB.Dispose();
                        daMDB.Dispose();
                        conn_MDB.Close();
                        conn_MDB.Dispose();
                    }
                }
                try
                {
                    // Only the first table is returned; null means nothing was filled or the
                    // connection could not be opened.
                    if (ds != null && ds.Tables != null && ds.Tables.Count > 0)
                    {
                        dt = ds.Tables[0];
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(getData_OLDB(ds)). Ex -- " + ex.Message, LOG0, SESSION_LOG, "S");
                    dt = null;
                }
                try
                {
                    ds.Dispose();
                }
                catch (Exception) { }
                return dt;
            }
            catch (Exception ex)
            {
                log.WriteLog("Error - " + ex.Message, LOG0, SESSION_LOG, "S");
                return dt;
            }
        }

        #endregion

        #region SQL

        //-------------------------------------------------
        //Function To get Data
        //-------------------------------------------------
        private System.Data.DataTable getData_SQL(string sQuery, string tblName)
        {          
            DataSet ds = new DataSet();
            DataTable dt = null;
            try
            {
                // Unlike Append_Catalog_SQL, reads use sConnString_SQLDB rather than
                // DBConn.ConnectionString.
                using (SqlConnection conn_SQLDB = new SqlConnection(sConnString_SQLDB))
                {
                    SqlCommand cmdSQLDB = new SqlCommand(sQuery, conn_SQLDB);
                    conn_SQLDB.Open();
                    SqlDataAdapter daSQLDB = new SqlDataAdapter(cmdSQLDB);
                    try
                    {
                        // Fill errors are caught here, so the adapter and connection below are
                        // still disposed and the method returns null or the partly filled table
                        // instead of throwing.
                        daSQLDB.Fill(ds, tblName);
                    }
                    catch (Exception ex)
                    {
                        log.WriteLog("Error - " + ex.Message, LOG3, SESSION_LOG, "S");
                    }
                    daSQLDB.Dispose();
                    conn_SQLDB.Close();
                    conn_SQLDB.Dispose();                   
                }
                try
                {
                    if (ds != null && ds.Tables != null && ds.Tables.Count > 0)
                    {
                        dt = ds.Tables[0];
                    }
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(GetData_MDB(ds)). Ex -- " + ex.Message, LOG0, SESSION_LOG, "S");
                    dt = null;
                }
                try
                {
                    ds.Dispose();
                }
                catch (Exception) { }
                return dt;
            }
            catch (Exception ex)
            {
                log.WriteLog("Error - " + ex.Message, LOG0, SESSION_LOG, "S");
                return dt;
            }
        }

        //-------------------------------------------------
        //Append To Catalog_Temp
        //-------------------------------------------------
        private void Append_Catalog_SQL(List<Included_Files> lstSource)
        {
            try
            {
                // The audit setup runs only for a non-empty batch while Bytes_Inserted is still
                // zero, normally the first batch of a session; a first batch of only zero-byte
                // files leaves the count at zero, so the next batch calls it again.
                if ((lstSource.Count > 0) && (Counter.Bytes_Inserted == 0))
                {
                    set_Backup_Audit();
                }                               

                string folderName = "";
                List<Included_Files> lstBackupFiles = new List<Included_Files>();
                // Iterating a separate list means later changes to lstSource's membership do not
                // affect this loop.
                lstBackupFiles.AddRange(lstSource);

                using (SqlConnection conn_SQLDB = new SqlConnection(DBConn.ConnectionString))
                {
                    string query = "";

                    // When bCatalogTemp is false, strTableName keeps whatever table name it
                    // already held.
                    if (bCatalogTemp)
                    {
                        strTableName = "[Catalog_Temp]";
                    }

                    // The bMillion insert adds the Status, TrfResult, PrepSize and PrepResult
                    // columns; the parameters added below match this choice, so the two branches
                    // must be changed together.
                    if (bMillion)
                    {
                        query = "INSERT INTO " + strTableName + "(DateStamp, SetNameID, Extension, [File], Attributes, [Filename], StoreName, OrigSize, EncryptMethod,  BackupLocation, ModifiedDate, ProcessStage, [SubFolder], [Patch], [FullPFolder], [StoreMethod], [DependentFolder], [DependentSN], [Status], [TrfResult], [PrepSize], [PrepResult])  VALUES (@DateStamp, @SetNameID, @Extension, @File, @Attributes, @Filename, @StoreName, @OrigSize, @EncryptMethod,  @BackupLocation, @ModifiedDate, @ProcessStage, @SubFolder, @Patch, @FullPFolder, @StoreMethod, @DependentFolder, @DependentSN, @Status, @TrfResult, @PrepSize, @PrepResult)"; 
                    }
                    else
                    {
                        query = "INSERT INTO " + strTableName + "(DateStamp, SetNameID, Extension, [File], Attributes, [Filename], StoreName, OrigSize, EncryptMethod,  BackupLocation, ModifiedDate, ProcessStage, SubFolder, Patch, FullPFolder, StoreMethod, DependentFolder, DependentSN)  VALUES (@DateStamp, @SetNameID, @Extension, @File, @Attributes, @Filename, @StoreName, @OrigSize, @EncryptMethod,  @BackupLocation, @ModifiedDate, @ProcessStage, @SubFolder, @Patch, @FullPFolder, @StoreMethod, @DependentFolder, @DependentSN)";
                    }
                    conn_SQLDB.Open();
                    try
                    {
                        foreach (Included_Files oFile in lstBackupFiles)
                        {
                            // A new command is built for each file on the one open connection;
                            // only the file path, size and modified date vary from row to row.
                            using (SqlCommand cmdSQLDB = new SqlCommand(query, conn_SQLDB))
                            {
                                try
                                {
                                    // The date stamp is sent as a DateTime value. The modified
                                    // date is sent as formatted text, which the database has to
                                    // parse as "MM/dd/yyyy h:mm:ss tt" under its own language
                                    // settings.
                                    cmdSQLDB.Parameters.AddWithValue("@DateStamp", System.DateTime.Now);
                                    cmdSQLDB.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                    cmdSQLDB.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
                                    // File holds the upper-cased path and Filename the path
                                    // exactly as given.
                                    cmdSQLDB.Parameters.AddWithValue("@File", oFile.Filepath.ToUpper());
                                    cmdSQLDB.Parameters.AddWithValue("@Attributes", Preferences.EncryptPW.ToString());
                                    cmdSQLDB.Parameters.AddWithValue("@Filename", oFile.Filepath);
                                    try
                                    {
                                        cmdSQLDB.Parameters.AddWithValue("@StoreName", folderName.ToString());
                                    }
                                    catch (Exception ex)
                                    {
                                        cmdSQLDB.Parameters.AddWithValue("@StoreName", "ERROR" + Counter.Files_Inserted.ToString() + ".rbx");
                                        log.WriteLog("StoreName Error - " + ex.Message, LOG3, SESSION_LOG, "S");
                                    }
                                    cmdSQLDB.Parameters.AddWithValue("@OrigSize", oFile.FileSize);

                                    if (bMillion)
                                    {
                                        // bMillion runs always store EncryptMethod 1 and
                                        // ProcessStage "4"; other runs use iEncryptionMethod and
                                        // ProcessStage "0".
                                        cmdSQLDB.Parameters.AddWithValue("@EncryptMethod", 1);
                                    }
                                    else
                                    {
                                        cmdSQLDB.Parameters.AddWithValue("@EncryptMethod", iEncryptionMethod);
                                    }

                                    cmdSQLDB.Parameters.AddWithValue("@BackupLocation", Sch_Prop.BackupLocation);
                                    cmdSQLDB.Parameters.AddWithValue("@ModifiedDate", oFile.ModifiedDate.ToString("MM/dd/yyyy h:mm:ss tt"));
                                    if (bMillion)
                                    {
                                        cmdSQLDB.Parameters.AddWithValue("@ProcessStage", "4");
                                    }
                                    else
                                    {
                                        cmdSQLDB.Parameters.AddWithValue("@ProcessStage", "0");
                                    }
                                    // Every row of the batch gets the same SubFolder, e.g. "/001",
                                    // and is marked as a Full entry with Patch 0 and StoreMethod
                                    // 1.
                                    cmdSQLDB.Parameters.AddWithValue("@SubFolder", "/" + BackupSet_Info.Next_SubFolder);
                                    cmdSQLDB.Parameters.AddWithValue("@Patch", 0);
                                    cmdSQLDB.Parameters.AddWithValue("@FullPFolder", "Full");
                                    cmdSQLDB.Parameters.AddWithValue("@StoreMethod", 1);
                                    cmdSQLDB.Parameters.AddWithValue("@DependentFolder", "");
                                    cmdSQLDB.Parameters.AddWithValue("@DependentSN", "");
                                    if (bMillion)
                                    {
                                        cmdSQLDB.Parameters.AddWithValue("@Status", (Int32)StaminaClient.STORE_STATUS.STORE_NEW_TEMP);
                                        cmdSQLDB.Parameters.AddWithValue("@TrfResult", 0);
                                        cmdSQLDB.Parameters.AddWithValue("@PrepSize", oFile.FileSize);
                                        cmdSQLDB.Parameters.AddWithValue("@PrepResult", 0);
                                    }
                                    // The insert and both counter updates happen under one lock,
                                    // so concurrent callers on this form cannot interleave them,
                                    // and Bytes_Inserted, which is not updated atomically, changes
                                    // only inside it.
                                    lock (this)
                                    {
                                        // If the insert throws, neither counter is advanced for
                                        // that file.
                                        cmdSQLDB.ExecuteNonQuery();
                                        Interlocked.Increment(ref Counter.Files_Inserted);
                                        Counter.Bytes_Inserted += oFile.FileSize;
                                    }
                                    log.WriteLog("Inserted File(" + Counter.Files_Inserted.ToString() + ") - " + oFile.Filepath, LOG0, SESSION_LOG, "");
                                }
                                catch (Exception ex)
                                {
                                    // A failed row is logged and the loop moves on to the next
                                    // file, so one bad file does not stop the batch.
                                    log.WriteLog("Error - " + ex.Message, LOG3, SESSION_LOG, "S");
                                }
                                cmdSQLDB.Dispose();
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }
                    finally
                    {
                        // The connection is closed even if the loop fails; the using disposes it
                        // once more, which is harmless.
                        conn_SQLDB.Close();
                        conn_SQLDB.Dispose();
                    }
                } //using (System.Data.SqlClient.SqlConnection conn_SQLDB = new System.Data.SqlClient.SqlConnection(DBConn.ConnectionString))

            }
            catch (Exception ex)
            {
                log.WriteLog("Error - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        #endregion

        #region UpdateBackupAudit

        //-------------------------------------------------
        //Function To Update BackupAudit
        //-------------------------------------------------
        private void updateBackupAudit_OLDB(long lFilesSelected, long lSelectedBytes)
        {
            try
            {
                using (OleDbConnection conn_MDB = new OleDbConnection(sConnString_AccessDB))
                {
                    // The update touches every BackupAudit row for the set; if none match, nothing
                    // changes and no error is raised.
                    string Query = "UPDATE [BackupAudit] SET DateStamp  = @DateStamp, Selected = @Selected, SelectedBytes = @SelectedBytes WHERE SetNameID = @SetNameID";
                    conn_MDB.Open();
                    try
                    {
                        using (OleDbCommand cmdMDB = new OleDbCommand(Query, conn_MDB))
                        {
                            try
                            {
                                // Because OleDb binds by position, these parameters must be added
                                // in the same order as the placeholders in Query; DateStamp is
                                // sent as text in the current culture's format.
                                cmdMDB.Parameters.AddWithValue("@DateStamp", System.DateTime.Now.ToString());
                                cmdMDB.Parameters.AddWithValue("@Selected", lFilesSelected);
                                cmdMDB.Parameters.AddWithValue("@SelectedBytes", lSelectedBytes);
                                cmdMDB.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                cmdMDB.ExecuteNonQuery();
                            }
                            catch (Exception ex)
                            {
                                log.WriteLog("Error - " + ex.Message, LOG3, SESSION_LOG, "S");
                            }
                            cmdMDB.Dispose();
                        }
                    }
                    catch (Exception)
                    {
                    }
                    conn_MDB.Close();
                    conn_MDB.Dispose();
                }

            }
            catch (Exception ex)
            {
                log.WriteLog("Error - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        //-------------------------------------------------
        //Function To Update BackupAudit
        //-------------------------------------------------
        private void updateBackupAudit_SQL(long lFilesSelected, long lSelectedBytes)
        {
            try
            {
                using (SqlConnection conn_SQLDB = new SqlConnection(sConnString_SQLDB))
                {
                    string Query = "UPDATE [BackupAudit] SET DateStamp  = @DateStamp, Selected = @Selected, SelectedBytes = @SelectedBytes WHERE SetNameID = @SetNameID";
                    conn_SQLDB.Open();
                    try
                    {
                        using (SqlCommand cmdSQLDB = new SqlCommand(Query, conn_SQLDB))
                        {
                            try
                            {
                                // The SQL Server version sends DateStamp as a DateTime value
                                // rather than text, so its stored form does not depend on the
                                // client culture.
                                cmdSQLDB.Parameters.AddWithValue("@DateStamp", System.DateTime.Now);
                                cmdSQLDB.Parameters.AddWithValue("@Selected", lFilesSelected);
                                cmdSQLDB.Parameters.AddWithValue("@SelectedBytes", lSelectedBytes);
                                cmdSQLDB.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
                                cmdSQLDB.ExecuteNonQuery();
                            }
                            catch (Exception ex)
                            {
                                log.WriteLog("Error - " + ex.Message, LOG3, SESSION_LOG, "S");
                            }
                            cmdSQLDB.Dispose();
                        }
                    }
                    catch (Exception)
                    {
                    }
                    conn_SQLDB.Close();
                    conn_SQLDB.Dispose();
                }

            }
            catch (Exception ex)
            {
                log.WriteLog("Error - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }

        #endregion

        //-------------------------------------------------
        //Store Name Generation 
        //-------------------------------------------------
        private void gen_StoreName()
        {
            try
            {
                // A failure on any file ends the loop, so the files after it get no store name.
                foreach (Included_Files oFile in lstFinalList)
                {
                    GenerateStoreName objName = new GenerateStoreName();
                    // Sequence numbers start at 1: with Files_Scanned at 0 and three files, the
                    // numbers passed are 1, 2 and 3, and the counter ends at 4.
                    if (Counter.Files_Scanned == 0)
                    {
                        Counter.Files_Scanned = 1;
                    }
                    // Each call gets the upper-cased Next_Extension, so get_Next_SubFolder has to
                    // have set it first, or ToUpper throws on null.
                    objName.StoreNameCreate(oFile.Filepath.ToString(), BackupSet_Info.Next_Extension.ToUpper(), Counter.Files_Scanned, 3, 0, "Files");
                    Counter.Files_Scanned++;
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Error(gen_StoreName) - " + ex.Message, LOG3, SESSION_LOG, "S");
            }
        }
    }
}
