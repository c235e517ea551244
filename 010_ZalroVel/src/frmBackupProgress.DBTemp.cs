/*
 * Keeps the [DBNames] tracking table of the DBTemp database in step with a backup run, and picks
 * which temporary database the transfer stage takes next. Each helper opens its own OleDb
 * connection from a connection string on ZalroVel.DBConn, runs one statement, and closes the
 * connection; exceptions are caught and logged, so callers see a null or empty result rather than
 * an exception. UpdateCount_DBTemp turns the running Counter.Files_Inserted total into a
 * per-database count. Check_ZeroCountRecords_DBTemp reads rows through Select_DBTemp and removes
 * empty ones through DeleteRecord_DBTemp, which also deletes the matching file.
 * ST_TempdbNameforTransfer returns the next database name, and once none is left and preparation
 * is complete it runs the sync step and DeleteTempDBforTransfers a single time.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Windows.Forms;
using Microsoft.Win32;
using System.ServiceProcess;
using RBSysLibNet82;
using GetDirectorySize;
using VssLibrary;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Runtime.Remoting.Lifetime;


namespace ZalroVel
{
    public partial class frmBackupProgress : Form
    {
        /// <summary>
        /// Writes into the [DBNames] row for the current temp database the number of files inserted
        /// since the previous call. Counter.Files_Inserted is a running total, so the stored count
        /// is its difference from DBTemp_SumRecordsCount. For example, a total of 1500 and a stored
        /// sum of 1200 give 300, and after a successful update the sum becomes 1500, so the next
        /// call starts from there.
        /// </summary>
        private void UpdateCount_DBTemp()
        {
            string strUpdate_Query = "";
            Int64 CurrentCount = 0;

            try
            {
                log.WriteLog("Calling Update_DBTemp()..", LOG2, SESSION_LOG, "S");

                using (OleDbConnection oconnx = new OleDbConnection(ZalroVel.DBConn.ConnString_DBTemp))
                {
                    oconnx.Open();

                    // With no sum recorded yet, the whole running total is counted toward this
                    // database.
                    if (ZalroVel.DBConn.DBTemp_SumRecordsCount == 0)
                    {
                        CurrentCount = Counter.Files_Inserted;
                    }
                    else
                    {
                        CurrentCount = Counter.Files_Inserted - ZalroVel.DBConn.DBTemp_SumRecordsCount;
                    }

                    // For a BMR set, the same statement also sets Status to 2.
                    // ST_TempdbNameforTransfer orders by Status descending, so such rows are
                    // picked before Status 1 rows.
                    if (ZalroVel.BackupSet_Info.BMR)
                    {
                        // The row is matched on database name, set ID and the set's
                        // Next_Extension. Both text values pass through EscapeSqlText before being
                        // quoted into the SQL.
                        strUpdate_Query = "UPDATE [DBNames] SET RecordsCount = " + CurrentCount + ", [Status] = 2 WHERE DBName = '" + EscapeSqlText(ZalroVel.DBConn.DBTemp_CurrentDBName) + "' AND SetNameID = " + ZalroVel.BackupSet_Info.SetNameID + " AND Extension = '" + EscapeSqlText(ZalroVel.BackupSet_Info.Next_Extension) + "'";
                    }
                    else
                    {
                        strUpdate_Query = "UPDATE [DBNames] SET RecordsCount = " + CurrentCount + " WHERE DBName = '" + EscapeSqlText(ZalroVel.DBConn.DBTemp_CurrentDBName) + "' AND SetNameID = " + ZalroVel.BackupSet_Info.SetNameID + " AND Extension = '" + EscapeSqlText(ZalroVel.BackupSet_Info.Next_Extension) + "'";
                    }

                    try
                    {
                        using (OleDbCommand ocmdx = new OleDbCommand(strUpdate_Query, oconnx))
                        {
                            try
                            {
                                // An empty current name skips the update, and
                                // DBTemp_SumRecordsCount then stays where it was. Those files are
                                // therefore still included in the difference written by the next
                                // call that has a name.
                                if (!(string.IsNullOrEmpty(ZalroVel.DBConn.DBTemp_CurrentDBName)))
                                {
                                    ocmdx.ExecuteNonQuery();
                                    log.WriteLog("DBName Updated - (" + ZalroVel.DBConn.DBTemp_CurrentDBName + ", " + CurrentCount + ")", LOG2, SESSION_LOG, "S");

                                    // The sum advances only after ExecuteNonQuery returns. If the
                                    // update throws, the sum is unchanged and the same files are
                                    // counted again on the next call.
                                    ZalroVel.DBConn.DBTemp_SumRecordsCount = Counter.Files_Inserted;
                                }
                            }
                            catch (Exception exc1)
                            {
                                this.log.WriteLog("Excp(Update_DBTemp) => " + exc1.Message, LOG0, BACKUP_LOG, "S");
                            }

                            ocmdx.Dispose();
                        }
                    }
                    catch (Exception exc1)
                    {
                        this.log.WriteLog("Excp(Update_DBTemp(command)) => " + exc1.Message, LOG0, BACKUP_LOG, "S");
                    }
                    finally
                    {
                        // The finally block closes the connection whether building or running the
                        // command failed or succeeded.
                        oconnx.Close();
                        oconnx.Dispose();
                    }
                }
            }
            catch (Exception ex)
            {
                this.log.WriteLog("Excp(Update_DBTemp) => " + ex.Message, LOG0, BACKUP_LOG, "S");
            }
        }


        /// <summary>
        /// Runs a query against the DBTemp database and returns the first result table. The
        /// connection is opened, filled and closed inside the call, so the returned DataTable is
        /// read without any open connection. The result is null when Fill fails, when no table
        /// comes back, or when any exception is caught.
        /// </summary>
        private DataTable Select_DBTemp(string query)
        {
            DataSet dsData = new DataSet();
            DataTable dtbl = null;

            try
            {
                log.WriteLog("Calling Select_DBTemp()..", LOG3, SESSION_LOG, "P");
                log.WriteLog("Calling Select_DBTemp()..DBConn.ConnString_DBTemp = " + ZalroVel.DBConn.ConnString_DBTemp.ToString(), LOG3, SESSION_LOG, "P");
                // A null query makes query.ToString() throw here; the outer catch then logs it and
                // returns null.
                log.WriteLog("Calling Select_DBTemp()..query = " + query.ToString(), LOG3, SESSION_LOG, "P");

                using (OleDbConnection oconnx = new OleDbConnection(ZalroVel.DBConn.ConnString_DBTemp))
                {

                    OleDbCommand ocmdx = new OleDbCommand(query, oconnx);

                    if (oconnx.State != ConnectionState.Open)
                    {
                        oconnx.Open();
                    }

                    OleDbDataAdapter odadx = new OleDbDataAdapter(ocmdx);

                    // A Fill failure is logged and not rethrown. dsData is then left without
                    // tables, and the method returns null below.
                    try
                    {
                        odadx.Fill(dsData);
                    }
                    catch (Exception ex)
                    {
                        this.log.WriteLog("Excp(Select_DBTemp) - 1 : " + ex.Message, LOG0, SESSION_LOG, "P");
                    }

                    ocmdx.Dispose();
                    odadx.Dispose();
                    oconnx.Close();
                    oconnx.Dispose();
                }

                // populate records to datatable
                try
                {
                    // Only the first table is kept; any further result tables in dsData are not
                    // returned.
                    if (dsData != null)
                        if (dsData.Tables != null)
                            if (dsData.Tables.Count > 0)
                                dtbl = dsData.Tables[0];
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(GetData_MDB(ds)). Ex -- " + ex.Message, LOG0, SESSION_LOG, "P");
                    dtbl = null;
                }

                // dispose dataset
                try
                {
                    // Errors while disposing the DataSet are swallowed, so they cannot replace the
                    // table already chosen for return.
                    if (dsData != null)
                        dsData.Dispose();
                }
                catch (Exception ex)
                { }


                return dtbl;
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(Select_DBTemp) - 2 : " + ex.Message, LOG0, SESSION_LOG, "P");
                return dtbl;
            }
        }

        /// <summary>
        /// Runs one caller-built non-query statement against the DBTemp database on its own
        /// connection. Nothing is returned, so a failed statement shows up only as a BACKUP_LOG
        /// entry, and the caller cannot tell how many rows changed.
        /// </summary>
        private void Updates_DBTemp(string query)
        {
            try
            {
                log.WriteLog("Calling Updates_DBTemp()..", LOG3, SESSION_LOG, "P");

                using (OleDbConnection oconnx = new OleDbConnection(ZalroVel.DBConn.ConnString_DBTemp))
                {
                    oconnx.Open();

                    try
                    {
                        using (OleDbCommand ocmdx = new OleDbCommand(query, oconnx))
                        {
                            try
                            {
                                ocmdx.ExecuteNonQuery();
                            }
                            catch (Exception exc)
                            {
                                this.log.WriteLog("Excp(Updates_DBTemp) => " + exc.Message, LOG0, BACKUP_LOG, "P");
                            }
                            ocmdx.Dispose();
                        }
                    }
                    catch (Exception exc)
                    {
                        this.log.WriteLog("Excp(Updates_DBTemp(command)) => " + exc.Message, LOG0, BACKUP_LOG, "P");
                    }
                    finally
                    {
                        oconnx.Close();
                        oconnx.Dispose();
                    }

                }

            }
            catch (Exception ex)
            {
                this.log.WriteLog("Excp(Updates_DBTemp) => " + ex.Message, LOG0, BACKUP_LOG, "P");
            }
        }

        /// <summary>
        /// Uses the same fill-and-return-first-table pattern as Select_DBTemp, but it reads the
        /// preparation database through ConnString_PrepDB. It logs under an empty category instead
        /// of "P" and does not log the query or connection string.
        /// </summary>
        private DataTable Select_DBTemp_Prep(string query)
        {
            DataSet dsData = new DataSet();
            DataTable dtbl = null;

            try
            {
                log.WriteLog("Calling Select_DBTemp_Prep()..", LOG3, SESSION_LOG, "");

                using (OleDbConnection oconnx = new OleDbConnection(ZalroVel.DBConn.ConnString_PrepDB))
                {
                    OleDbCommand ocmdx = new OleDbCommand(query, oconnx);
                    oconnx.Open();
                    OleDbDataAdapter odadx = new OleDbDataAdapter(ocmdx);

                    try
                    {
                        odadx.Fill(dsData);
                    }
                    catch (Exception ex)
                    {
                        this.log.WriteLog("Excp(Select_DBTemp_Prep) - " + ex.Message, LOG0, SESSION_LOG, "");
                    }

                    ocmdx.Dispose();
                    odadx.Dispose();
                    oconnx.Close();
                    oconnx.Dispose();
                }

                // populate records to datatable
                try
                {
                    if (dsData != null)
                        if (dsData.Tables != null)
                            if (dsData.Tables.Count > 0)
                                dtbl = dsData.Tables[0];
                }
                catch (Exception ex)
                {
                    log.WriteLog("Excp(Select_DBTemp_Prep(dsData)). Ex -- " + ex.Message, LOG0, SESSION_LOG, "");
                    dtbl = null;
                }

                // dispose dataset
                try
                {
                    if (dsData != null)
                        dsData.Dispose();
                }
                catch (Exception ex)
                { }

                return dtbl;
            }
            catch (Exception ex)
            {
                this.log.WriteLog("Excp(Select_DBTemp_Prep) - " + ex.Message, LOG0, SESSION_LOG, "");
                return dtbl;
            }
        }

        /// <summary>
        /// Removes every [DBNames] row whose RecordsCount is 0, together with its database file.
        /// The SELECT has no set ID or extension filter, so rows of all backup sets are considered,
        /// not only the current one.
        /// </summary>
        private void Check_ZeroCountRecords_DBTemp()
        {
            DataTable dtbl = null;
            string query = "";

            try
            {
                log.WriteLog("Calling Check_ZeroCountRecords_DBTemp()..", LOG3, SESSION_LOG, "S");

                query = "SELECT [ID], [DBName] FROM [DBNames] WHERE RecordsCount = 0";
                dtbl = Select_DBTemp(query);
                if (dtbl != null)
                {
                    int ID = 0;
                    string DBName = "";
                    if (dtbl.Rows.Count > 0)
                    {
                        // Each row has its own try/catch, so a row that fails to convert or delete
                        // is logged and the loop continues with the next row.
                        for (int i = 0; i < dtbl.Rows.Count; i++)
                        {
                            try
                            {
                                // A null ID becomes 0 and a null name becomes empty, and either
                                // one makes the row skipped. The ID goes through Convert.ToInt16,
                                // so a value above 32767 throws and lands in the per-row catch.
                                ID = Convert.ToInt16(dtbl.Rows[i]["ID"] == System.DBNull.Value ? 0 : Convert.ToInt16(dtbl.Rows[i]["ID"]));
                                DBName = (dtbl.Rows[i]["DBName"] == System.DBNull.Value ? "" : Convert.ToString(dtbl.Rows[i]["DBName"]));

                                if (ID > 0)
                                {
                                    if (!(string.IsNullOrEmpty(DBName)))
                                    {
                                        // The name is passed separately from the query so that
                                        // DeleteRecord_DBTemp can remove the file of that name
                                        // once the row is gone.
                                        query = "DELETE FROM [DBNames] WHERE [DBName] = '" + EscapeSqlText(DBName) + "' AND [ID] = " + ID + "";
                                        DeleteRecord_DBTemp(query, DBName);
                                    }
                                }
                            }
                            catch (Exception ex1)
                            {
                                this.log.WriteLog("Excp(Check_ZeroCountRecords_DBTemp) - " + ex1.Message, LOG0, SESSION_LOG, "S");
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                this.log.WriteLog("Excp(Check_ZeroCountRecords_DBTemp) - " + ex.Message, LOG0, SESSION_LOG, "S");
            }
        }

        /// <summary>
        /// Runs the given DELETE on the DBTemp database and deletes the file sDBName from
        /// DBTempPath only if at least one row was removed. When the statement fails or matches
        /// nothing, the file stays, so a file is not removed while its row remains.
        /// </summary>
        private void DeleteRecord_DBTemp(string query, string sDBName)
        {
            try
            {
                log.WriteLog("Calling DeleteRecord_DBTemp()..", LOG3, SESSION_LOG, "S");

                using (OleDbConnection oconnx = new OleDbConnection(ZalroVel.DBConn.ConnString_DBTemp))
                {
                    oconnx.Open();

                    try
                    {
                        using (OleDbCommand ocmdx = new OleDbCommand(query, oconnx))
                        {
                            try
                            {
                                log.WriteLog("Query - " + query, LOG3, SESSION_LOG, "S");
                                if (ocmdx.ExecuteNonQuery() > 0)
                                {
                                    // The path is DBTempPath passed through AppendBS, followed by
                                    // the bare name. A file that does not exist is skipped without
                                    // error.
                                    if (File.Exists(AppendBS(ZalroVel.DBConn.DBTempPath) + sDBName))
                                        File.Delete(AppendBS(ZalroVel.DBConn.DBTempPath) + sDBName);
                                }
                            }
                            catch (Exception exc)
                            {
                                this.log.WriteLog("Excp(DeleteRecord_DBTemp) => " + exc.Message, LOG0, BACKUP_LOG, "S");
                            }
                            ocmdx.Dispose();
                        }
                    }
                    catch (Exception exc)
                    {
                        this.log.WriteLog("Excp(DeleteRecord_DBTemp) => " + exc.Message, LOG0, BACKUP_LOG, "S");
                    }
                    finally
                    {
                        oconnx.Close();
                        oconnx.Dispose();
                    }
                }

            }
            catch (Exception ex)
            {
                this.log.WriteLog("Excp(DeleteRecord_DBTemp) => " + ex.Message, LOG0, BACKUP_LOG, "S");
            }
        }

        /// <summary>
        /// Returns the name of the next temp database for the current set and extension, and stores
        /// that row's Status in ST_PrepStatus. The descending order puts Status '2' rows before
        /// '1'; rows with other statuses are not selected. An empty string means no row qualified
        /// or an exception was logged.
        /// </summary>
        private string ST_TempdbNameforTransfer()
        {
            log.WriteLog("Calling ST_TempdbNameforTransfer()..", LOG3, SESSION_LOG, "T");

            string query = "";

            try
            {

                query = "Select DBName, Status from DBNames WHERE [SetNameID] = " + ZalroVel.BackupSet_Info.SetNameID + " AND [Extension] = '" + EscapeSqlText(ZalroVel.BackupSet_Info.Next_Extension) + "' AND Status In ('2', '1') ORDER BY Status Desc";
                DataTable dt = new DataTable();
                dt = Select_DBTemp(query);

                log.WriteLog("ST_TempdbNameforTransfer() -- IsPrepCompleted : " + IsPrepCompleted.ToString(), LOG3, SESSION_LOG, "T");
                log.WriteLog("ST_TempdbNameforTransfer() -- IsScanCompleted : " + IsScanCompleted.ToString(), LOG3, SESSION_LOG, "T");
                log.WriteLog("ST_TempdbNameforTransfer() -- isFBChecked : " + isFBChecked.ToString(), LOG3, SESSION_LOG, "T");

                // Only the first row is used. ItemArray index 0 is DBName and index 1 is Status,
                // matching the order of the SELECT list.
                if (dt != null && dt.Rows.Count > 0)
                {
                    this.ST_PrepStatus = dt.Rows[0].ItemArray[1].ToString();
                    return dt.Rows[0].ItemArray[0].ToString();
                }
                else
                {
                    // Whether sTempDBName is empty or not, the finishing step below runs only once
                    // IsPrepCompleted is true. Before that, an empty string is returned and no
                    // field changes.
                    if (string.IsNullOrEmpty(sTempDBName))
                    {
                        log.WriteLog("ST_TempdbNameforTransfer() -- sTempDBName : " + sTempDBName, LOG3, SESSION_LOG, "T");
                        if (IsPrepCompleted == true)
                        {
                            ST_TransCompleted = true;
                            // isTransCompleted keeps the finish from repeating. The first call
                            // after preparation ends resets intTotalDBFiles, runs CallSyncProcess
                            // and deletes the transfer databases; later calls only set
                            // ST_TransCompleted again. The flag is set before CallSyncProcess, so
                            // an exception there still leaves the finish marked as done.
                            if (isTransCompleted == false)
                            {
                                intTotalDBFiles = 0;

                                isTransCompleted = true;

                                CallSyncProcess();

                                DeleteTempDBforTransfers();
                            }
                        }

                        return "";
                    }

                    // Same finishing step as the branch above, reached when sTempDBName is not
                    // empty; it lacks only the extra log line.
                    if (IsPrepCompleted == true)
                    {
                        ST_TransCompleted = true;
                        if (isTransCompleted == false)
                        {
                            intTotalDBFiles = 0;

                            isTransCompleted = true;

                            CallSyncProcess();

                            DeleteTempDBforTransfers();
                        }
                    }

                    return "";
                }
            }
            catch (Exception ex)
            {
                this.log.WriteLog("Excp(ST_TempdbNameforTransfer) => " + ex.Message, LOG0, BACKUP_LOG, "T");
                return "";
            }
        }

        /// <summary>
        /// Deletes the per-transfer .mdb files of the current set and extension from
        /// sTrans_DB_Folder under DB_Path. With SetNameID 7 and Next_Extension "A", files matching
        /// "7_A_backup_*.mdb" are deleted, except "DBTemp_7_A.mdb", "tempdb.mdb" and "dbtemp.mdb".
        /// A failed delete is logged and the loop goes on.
        /// </summary>
        private void DeleteTempDBforTransfers()
        {
            try
            {
                log.WriteLog("DeleteTempDBforTransfers()", LOG3, SESSION_LOG, "T");

                string sNoDeleteDBName = "";

                sNoDeleteDBName = "DBTemp_" + ZalroVel.BackupSet_Info.SetNameID + "_" + ZalroVel.BackupSet_Info.Next_Extension + ".mdb";

                if (!(string.IsNullOrEmpty(ZalroVel.DBConn.DB_Path)))
                {
                    // The DirectoryInfo is built before sTrans_DB_Folder is checked, but nothing
                    // is read from it unless the folder name is non-empty.
                    DirectoryInfo d = new DirectoryInfo(AppendBS(ZalroVel.DBConn.DB_Path) + AppendBS(sTrans_DB_Folder));

                    if (!(string.IsNullOrEmpty(sTrans_DB_Folder)))
                    {
                        foreach (var file in d.GetFiles(ZalroVel.BackupSet_Info.SetNameID.ToString() + "_" + ZalroVel.BackupSet_Info.Next_Extension.ToString() + "_backup_*.mdb"))
                        {
                            // Names are compared in lower case, so a protected file is kept
                            // regardless of the letter case of its name.
                            if (file.Name.ToLower() != sNoDeleteDBName.ToLower() && file.Name.ToLower() != "tempdb.mdb" && file.Name.ToLower() != "dbtemp.mdb")
                            {
                                String s = System.IO.Path.GetExtension(file.Name.ToLower());
                                // A file whose extension is .ldb is left in place.
                                if (s != ".ldb")
                                {
                                    try
                                    {
                                        file.Delete();
                                    }
                                    catch (Exception exc)
                                    {
                                        this.log.WriteLog("Excp(DeleteTempDBforTransfers(file.Delete)) => " + exc.Message, LOG0, BACKUP_LOG, "T");
                                    }

                                    // This line follows the try/catch, so it is logged even when
                                    // file.Delete threw.
                                    log.WriteLog("TempDB - " + file.Name + " deleted.", LOG2, SESSION_LOG, "T");
                                }
                            }
                        }
                    }
                    else
                    {
                        log.WriteLog("sTempDBName value is empty.", LOG0, BACKUP_LOG, "T");
                    }
                }
                else
                {
                    log.WriteLog("DBConn.DB_Path value is empty.", LOG0, BACKUP_LOG, "T");
                }
            }
            catch (Exception ex)
            {
                this.log.WriteLog("Error(DeleteTempDBforTransfers) - " + ex.Message, LOG0, SESSION_LOG, "T");
            }
        }

    }
}
