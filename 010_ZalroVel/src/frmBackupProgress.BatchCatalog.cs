/*
 * Copies the catalog rows gathered for a batch into the [Catalog] table through either OLE DB or
 * SQL Server, and decides when a running backup has finished its transfer stage. Both insert
 * methods read the source rows with GetCatalogTempRecordsforBatch and call set_Backup_Audit unless
 * the shared bSetAudit flag is already true. They then build and run one INSERT per row, whose
 * column list depends on that row. CallSyncProcess compares form counters, label texts and
 * objPrepSet totals. When they show the work is done, it stops the transfer timer, sets the
 * BCComplete registry value, calls UpdateBackupStatus and starts tmrSynch.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.Data.SqlClient;
using System.IO;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.Win32;
using ScanLibrary;
using VssLibrary;
using VelreVel;
using RemoteExchClient;
using GetDirectorySize;
using System.Security;
using System.Security.Principal;
using System.ServiceProcess;
using Microsoft.Win32.SafeHandles;
using Microsoft.Experimental.IO;
using RBSysLibNet82;

namespace ZalroVel
{
	public partial class frmBackupProgress : System.Windows.Forms.Form
	{
        /// <summary>
        /// Returns true whenever the source table had at least one row, even if some or all of the
        /// row inserts failed and were only logged. It returns false when there were no rows, or
        /// when reading rows, the audit call or opening the connection threw. For example, with 3
        /// rows where one has SetNameID "abc", 2 rows are inserted, one error is logged, and the
        /// result is true.
        /// </summary>
        private bool InsertPrimaryCatalogforTransBatch_MDB(string sConnString)
        {
            try
            {
                // The target connection comes from DBConn.ConnectionString. sConnString is used
                // only to select the source rows at the next step. The connection is opened only
                // after rows are known to exist.
                using (OleDbConnection conn = new OleDbConnection(DBConn.ConnectionString))
                {
                    String sSQLCommand;
                    int i;

                    System.Data.DataTable dtTemp = new System.Data.DataTable();
                    // The empty DataTable created above is replaced at once by the returned table,
                    // which may be null.
                    dtTemp = GetCatalogTempRecordsforBatch(sConnString);
                    // A null or empty result returns false before the audit step and before the
                    // connection is opened, so nothing is written.
                    if (dtTemp != null && dtTemp.Rows.Count > 0)
                    {
                        // bSetAudit is a form field shared with the SQL Server method. Whichever
                        // method finds rows first calls set_Backup_Audit. Later calls skip it
                        // while the flag stays true.
                        if (!bSetAudit)
                        {
                            set_Backup_Audit();
                            bSetAudit = true;
                        }
                        // Open is outside the inner try. A failure here reaches the outer catch,
                        // which logs it and returns false instead of true.
                        conn.Open();
                        try
                        {
                            sSQLCommand = "";
                            // The command text is rebuilt for every row because the optional
                            // PatchName and Plugin columns change the column list from row to row.
                            for (i = 0; i < dtTemp.Rows.Count; i++)
                            {
                                // These 18 fixed columns, FullPFolder and the 8 trailing columns
                                // make 27 columns, or up to 29 with both optional ones. Their
                                // order must match the Values list built below.
                                sSQLCommand = "INSERT INTO [Catalog] ([DateStamp], [SetNameID], [Extension], [File], [Restore], [Status], [Attributes], [Filename], [StoreMethod], [StoreName], [LongPathID], [OrigSize], [PrepSize], [PrepResult], [TrfResult], [EncryptMethod], [SubFolder], [Patch], ";
                                
                                // PatchName is named only when the row's text is non-empty. With
                                // an empty value the column is left out of the INSERT, so the
                                // database fills it as it would for any omitted column.
                                if (!string.IsNullOrEmpty(dtTemp.Rows[i]["PatchName"].ToString()))
                                {
                                    sSQLCommand += "[PatchName], ";
                                }

                                // FullPFolder always sits between the two optional columns, so the
                                // same position rule holds whichever of them are present.
                                sSQLCommand += "[FullPFolder], ";

                                // Plugin follows the same rule as PatchName. For example, a row
                                // with PatchName "p1" and an empty Plugin gets 28 columns and 28
                                // placeholders.
                                if (!string.IsNullOrEmpty(dtTemp.Rows[i]["Plugin"].ToString()))
                                {
                                    sSQLCommand += "[Plugin], ";
                                }

                                sSQLCommand += "[BackupLocation], [DependentFolder], [DependentSN], [ModifiedDate], [PatchResult], [LPathID], [PartialPurge], [ProcessStage])";

                                // The two conditional blocks below must use exactly the same tests
                                // as the column blocks above and the parameter blocks further
                                // down. Otherwise the column, placeholder and parameter counts
                                // would differ and the row's insert would fail.
                                sSQLCommand += " Values (@DateStamp, @SetNameID, @Extension, @File, @Restore, @Status, @Attributes, @Filename, @StoreMethod, @StoreName, @LongPathID, @OrigSize, @PrepSize, @PrepResult, @TrfResult, @EncryptMethod, @SubFolder, @Patch, ";

                                if (!string.IsNullOrEmpty(dtTemp.Rows[i]["PatchName"].ToString()))
                                {
                                    sSQLCommand += "@PatchName, ";
                                }

                                sSQLCommand += "@FullPFolder, ";

                                if (!string.IsNullOrEmpty(dtTemp.Rows[i]["Plugin"].ToString()))
                                {
                                    sSQLCommand += "@Plugin, ";
                                }

                                sSQLCommand += "@BackupLocation, @DependentFolder, @DependentSN, @ModifiedDate, @PatchResult, @LPathID, @PartialPurge, @ProcessStage)";

                                // A fresh command is created for each row so that no parameters
                                // carry over from the previous row.
                                using (OleDbCommand cmd = new OleDbCommand(sSQLCommand, conn))
                                {
                                    // This try covers the parameter conversions and the execution.
                                    // Any failure skips only this row, and the loop goes on to the
                                    // next one.
                                    try
                                    {
                                        // OLE DB binds parameters by their position in the
                                        // Parameters collection, not by name. So the AddWithValue
                                        // calls below must follow the placeholder order exactly.
                                        // Here the date is passed as text, unparsed.
                                        cmd.Parameters.AddWithValue("@DateStamp", dtTemp.Rows[i]["DateStamp"].ToString());
                                        // Every numeric field below follows one rule: empty text
                                        // becomes 0, and anything else goes through
                                        // Convert.ToInt32 (Convert.ToInt64 for the sizes). Text
                                        // that is not a whole number, or a value out of range,
                                        // throws. The row is then skipped by the catch below.
                                        if (dtTemp.Rows[i]["SetNameID"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@SetNameID", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@SetNameID", System.Convert.ToInt32(dtTemp.Rows[i]["SetNameID"].ToString()));

                                        // A DBNull cell gives an empty string through ToString.
                                        // That is why the empty-text tests on the numeric fields
                                        // also cover null cells, and why text columns receive ""
                                        // rather than a null.
                                        cmd.Parameters.AddWithValue("@Extension", dtTemp.Rows[i]["Extension"].ToString());
                                        cmd.Parameters.AddWithValue("@File", dtTemp.Rows[i]["File"].ToString());
                                        // Restore is always written as 0. The row's own Restore
                                        // value, if it has one, is not read.
                                        cmd.Parameters.AddWithValue("@Restore", 0);

                                        if (dtTemp.Rows[i]["Status"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@Status", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@Status", System.Convert.ToInt32(dtTemp.Rows[i]["Status"].ToString()));

                                        cmd.Parameters.AddWithValue("@Attributes", dtTemp.Rows[i]["Attributes"].ToString());
                                        cmd.Parameters.AddWithValue("@Filename", dtTemp.Rows[i]["Filename"].ToString());

                                        if (dtTemp.Rows[i]["StoreMethod"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@StoreMethod", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@StoreMethod", System.Convert.ToInt32(dtTemp.Rows[i]["StoreMethod"].ToString()));

                                        cmd.Parameters.AddWithValue("@StoreName", dtTemp.Rows[i]["StoreName"].ToString());

                                        if (dtTemp.Rows[i]["LongPathID"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@LongPathID", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@LongPathID", System.Convert.ToInt32(dtTemp.Rows[i]["LongPathID"].ToString()));

                                        // OrigSize and PrepSize are converted as 64-bit values, so
                                        // sizes above 2 GB are kept.
                                        if (dtTemp.Rows[i]["OrigSize"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@OrigSize", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@OrigSize", System.Convert.ToInt64(dtTemp.Rows[i]["OrigSize"].ToString()));

                                        if (dtTemp.Rows[i]["PrepSize"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@PrepSize", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@PrepSize", System.Convert.ToInt64(dtTemp.Rows[i]["PrepSize"].ToString()));

                                        // Convert.ToInt32 accepts leading and trailing spaces, so
                                        // " 7 " gives 7, while "7.0" or "abc" throw and the row is
                                        // skipped.
                                        if (dtTemp.Rows[i]["PrepResult"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@PrepResult", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@PrepResult", System.Convert.ToInt32(dtTemp.Rows[i]["PrepResult"].ToString()));

                                        if (dtTemp.Rows[i]["TrfResult"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@TrfResult", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@TrfResult", System.Convert.ToInt32(dtTemp.Rows[i]["TrfResult"].ToString()));

                                        if (dtTemp.Rows[i]["EncryptMethod"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@EncryptMethod", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@EncryptMethod", System.Convert.ToInt32(dtTemp.Rows[i]["EncryptMethod"].ToString()));

                                        cmd.Parameters.AddWithValue("@SubFolder", dtTemp.Rows[i]["SubFolder"].ToString());

                                        if (dtTemp.Rows[i]["Patch"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@Patch", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@Patch", System.Convert.ToInt32(dtTemp.Rows[i]["Patch"].ToString()));

                                        // This is added under the same test as the PatchName
                                        // column and placeholder, so that the parameter sits in
                                        // the matching position.
                                        if (!string.IsNullOrEmpty(dtTemp.Rows[i]["PatchName"].ToString()))
                                        {
                                            cmd.Parameters.AddWithValue("@PatchName", dtTemp.Rows[i]["PatchName"].ToString());
                                        }

                                        cmd.Parameters.AddWithValue("@FullPFolder", dtTemp.Rows[i]["FullPFolder"].ToString());

                                        // Plugin is added after FullPFolder and before
                                        // BackupLocation, matching its placeholder position.
                                        if (!string.IsNullOrEmpty(dtTemp.Rows[i]["Plugin"].ToString()))
                                        {
                                            cmd.Parameters.AddWithValue("@Plugin", dtTemp.Rows[i]["Plugin"].ToString());
                                        }

                                        cmd.Parameters.AddWithValue("@BackupLocation", dtTemp.Rows[i]["BackupLocation"].ToString());
                                        cmd.Parameters.AddWithValue("@DependentFolder", dtTemp.Rows[i]["DependentFolder"].ToString());
                                        cmd.Parameters.AddWithValue("@DependentSN", dtTemp.Rows[i]["DependentSN"].ToString());
                                        // In this OLE DB path, ModifiedDate goes in as the row's
                                        // text without any date parsing.
                                        cmd.Parameters.AddWithValue("@ModifiedDate", dtTemp.Rows[i]["ModifiedDate"].ToString());

                                        if (dtTemp.Rows[i]["PatchResult"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@PatchResult", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@PatchResult", System.Convert.ToInt32(dtTemp.Rows[i]["PatchResult"].ToString()));

                                        if (dtTemp.Rows[i]["LPathID"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@LPathID", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@LPathID", System.Convert.ToInt32(dtTemp.Rows[i]["LPathID"].ToString()));

                                        // PartialPurge and ProcessStage are passed as text without
                                        // the empty-to-zero rule used for the numeric fields.
                                        cmd.Parameters.AddWithValue("@PartialPurge", dtTemp.Rows[i]["PartialPurge"].ToString());
                                        cmd.Parameters.AddWithValue("@ProcessStage", dtTemp.Rows[i]["ProcessStage"].ToString());

                                        // One row is inserted per execution. The affected-row
                                        // count is not checked.
                                        cmd.ExecuteNonQuery();
                                    }
                                    catch (Exception ex)
                                    {
                                        // Only this row is lost. The loop continues, and the
                                        // method still returns true at the end.
                                        log.WriteLog("Excp(InsertPrimaryCatalogforTransBatch_MDB(ExecuteNonQuery)). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                                    }

                                    cmd.Dispose();
                                }
                            }
                        }
                        catch (Exception ex)
                        {
                            // This catches errors outside the per-row try, such as a missing
                            // PatchName or Plugin column in the source table when the command text
                            // is built. That stops the loop for all remaining rows, yet the method
                            // still returns true.
                            log.WriteLog("Excp(InsertPrimaryCatalogforTransBatch_MDB(command)). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                        }
                        finally
                        {
                            // The finally block closes the connection whether the loop finished or
                            // stopped early.
                            conn.Close();
                            conn.Dispose();
                        }

                        try
                        {
                            // Errors while disposing the source table are ignored, so they cannot
                            // change the result.
                            dtTemp.Dispose();
                        }
                        catch (Exception) { }

                        // True means that source rows were found and processed, not that every row
                        // was inserted.
                        return true;
                    }
                    else
                        return false;
                }
            }
            catch (Exception ex)
            {
                // This is reached for failures in GetCatalogTempRecordsforBatch, set_Backup_Audit
                // or conn.Open, and the method reports false.
                log.WriteLog("Excp(InsertPrimaryCatalogforTransBatch_MDB()). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                return false;
            }
        }

        /// <summary>
        /// This is the SQL Server counterpart of the MDB method. It follows the same rules for
        /// optional columns, empty numbers and per-row failures, but converts the two date fields.
        /// </summary>
        private bool InsertPrimaryCatalogforTransBatch_SQL(string sConnString)
        {
            try
            {
                // The target is DBConn.ConnectionString. sConnString only selects the source rows,
                // as in the OLE DB method.
                using (SqlConnection conn = new SqlConnection(DBConn.ConnectionString))
                {
                    String sSQLCommand;
                    int i;

                    System.Data.DataTable dtTemp = new System.Data.DataTable();
                    dtTemp = GetCatalogTempRecordsforBatch(sConnString);
                    // If no rows are found, the method returns false without calling the audit
                    // step or opening the connection.
                    if (dtTemp != null && dtTemp.Rows.Count > 0)
                    {
                        // The same bSetAudit field is tested here, so a run that already audited
                        // through the OLE DB method skips set_Backup_Audit here too.
                        if (!bSetAudit)
                        {
                            set_Backup_Audit();
                            bSetAudit = true;
                        }
                        // An Open failure is handled by the outer catch and makes the method
                        // return false.
                        conn.Open();
                        try
                        {
                            sSQLCommand = "";
                            // One INSERT is built and run per source row, with a column list that
                            // depends on that row's PatchName and Plugin values.
                            for (i = 0; i < dtTemp.Rows.Count; i++)
                            {
                                sSQLCommand = "INSERT INTO [Catalog] ([DateStamp], [SetNameID], [Extension], [File], [Restore], [Status], [Attributes], [Filename], [StoreMethod], [StoreName], [LongPathID], [OrigSize], [PrepSize], [PrepResult], [TrfResult], [EncryptMethod], [SubFolder], [Patch], ";

                                // The PatchName column is included only when the row has a
                                // non-empty PatchName. The same test must appear for the
                                // placeholder and the parameter below.
                                if (!string.IsNullOrEmpty(dtTemp.Rows[i]["PatchName"].ToString()))
                                {
                                    sSQLCommand += "[PatchName], ";
                                }

                                sSQLCommand += "[FullPFolder], ";

                                // The Plugin column is included only when the row's Plugin text is
                                // non-empty.
                                if (!string.IsNullOrEmpty(dtTemp.Rows[i]["Plugin"].ToString()))
                                {
                                    sSQLCommand += "[Plugin], ";
                                }

                                sSQLCommand += "[BackupLocation], [DependentFolder], [DependentSN], [ModifiedDate], [PatchResult], [LPathID], [PartialPurge], [ProcessStage])";

                                // SqlClient matches parameters by name, so the order of the
                                // AddWithValue calls matters less here. However, every placeholder
                                // still needs a parameter of the same name, which is why the
                                // optional tests are repeated.
                                sSQLCommand += " Values (@DateStamp, @SetNameID, @Extension, @File, @Restore, @Status, @Attributes, @Filename, @StoreMethod, @StoreName, @LongPathID, @OrigSize, @PrepSize, @PrepResult, @TrfResult, @EncryptMethod, @SubFolder, @Patch, ";

                                if (!string.IsNullOrEmpty(dtTemp.Rows[i]["PatchName"].ToString()))
                                {
                                    sSQLCommand += "@PatchName, ";
                                }

                                sSQLCommand += "@FullPFolder, ";

                                if (!string.IsNullOrEmpty(dtTemp.Rows[i]["Plugin"].ToString()))
                                {
                                    sSQLCommand += "@Plugin, ";
                                }

                                sSQLCommand += "@BackupLocation, @DependentFolder, @DependentSN, @ModifiedDate, @PatchResult, @LPathID, @PartialPurge, @ProcessStage)";

                                using (SqlCommand cmd = new SqlCommand(sSQLCommand, conn))
                                {
                                    // A conversion or execution failure for this row is logged,
                                    // and the loop moves on to the next row.
                                    try
                                    {
                                        // The date is parsed and passed as a DateTime value. An
                                        // empty or unparseable DateStamp throws, and the row is
                                        // skipped.
                                        cmd.Parameters.AddWithValue("@DateStamp", Convert.ToDateTime(dtTemp.Rows[i]["DateStamp"].ToString()));

                                        if (dtTemp.Rows[i]["SetNameID"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@SetNameID", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@SetNameID", System.Convert.ToInt32(dtTemp.Rows[i]["SetNameID"].ToString()));

                                        cmd.Parameters.AddWithValue("@Extension", dtTemp.Rows[i]["Extension"].ToString());
                                        cmd.Parameters.AddWithValue("@File", dtTemp.Rows[i]["File"].ToString());
                                        // Restore is always written as 0 here as well.
                                        cmd.Parameters.AddWithValue("@Restore", 0);

                                        if (dtTemp.Rows[i]["Status"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@Status", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@Status", System.Convert.ToInt32(dtTemp.Rows[i]["Status"].ToString()));

                                        cmd.Parameters.AddWithValue("@Attributes", dtTemp.Rows[i]["Attributes"].ToString());
                                        cmd.Parameters.AddWithValue("@Filename", dtTemp.Rows[i]["Filename"].ToString());

                                        if (dtTemp.Rows[i]["StoreMethod"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@StoreMethod", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@StoreMethod", System.Convert.ToInt32(dtTemp.Rows[i]["StoreMethod"].ToString()));

                                        cmd.Parameters.AddWithValue("@StoreName", dtTemp.Rows[i]["StoreName"].ToString());

                                        if (dtTemp.Rows[i]["LongPathID"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@LongPathID", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@LongPathID", System.Convert.ToInt32(dtTemp.Rows[i]["LongPathID"].ToString()));

                                        // OrigSize and PrepSize are converted as 64-bit values, so
                                        // sizes above 2 GB are kept.
                                        if (dtTemp.Rows[i]["OrigSize"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@OrigSize", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@OrigSize", System.Convert.ToInt64(dtTemp.Rows[i]["OrigSize"].ToString()));

                                        if (dtTemp.Rows[i]["PrepSize"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@PrepSize", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@PrepSize", System.Convert.ToInt64(dtTemp.Rows[i]["PrepSize"].ToString()));

                                        if (dtTemp.Rows[i]["PrepResult"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@PrepResult", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@PrepResult", System.Convert.ToInt32(dtTemp.Rows[i]["PrepResult"].ToString()));

                                        if (dtTemp.Rows[i]["TrfResult"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@TrfResult", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@TrfResult", System.Convert.ToInt32(dtTemp.Rows[i]["TrfResult"].ToString()));

                                        if (dtTemp.Rows[i]["EncryptMethod"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@EncryptMethod", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@EncryptMethod", System.Convert.ToInt32(dtTemp.Rows[i]["EncryptMethod"].ToString()));

                                        cmd.Parameters.AddWithValue("@SubFolder", dtTemp.Rows[i]["SubFolder"].ToString());

                                        if (dtTemp.Rows[i]["Patch"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@Patch", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@Patch", System.Convert.ToInt32(dtTemp.Rows[i]["Patch"].ToString()));

                                        // This is added only when the PatchName placeholder was
                                        // added, so that @PatchName has a value.
                                        if (!string.IsNullOrEmpty(dtTemp.Rows[i]["PatchName"].ToString()))
                                        {
                                            cmd.Parameters.AddWithValue("@PatchName", dtTemp.Rows[i]["PatchName"].ToString());
                                        }

                                        cmd.Parameters.AddWithValue("@FullPFolder", dtTemp.Rows[i]["FullPFolder"].ToString());

                                        // This is added only when the Plugin placeholder was
                                        // added.
                                        if (!string.IsNullOrEmpty(dtTemp.Rows[i]["Plugin"].ToString()))
                                        {
                                            cmd.Parameters.AddWithValue("@Plugin", dtTemp.Rows[i]["Plugin"].ToString());
                                        }

                                        cmd.Parameters.AddWithValue("@BackupLocation", dtTemp.Rows[i]["BackupLocation"].ToString());
                                        cmd.Parameters.AddWithValue("@DependentFolder", dtTemp.Rows[i]["DependentFolder"].ToString());
                                        cmd.Parameters.AddWithValue("@DependentSN", dtTemp.Rows[i]["DependentSN"].ToString());
                                        // ModifiedDate is converted in the same way. An empty
                                        // value throws, and the row is skipped.
                                        cmd.Parameters.AddWithValue("@ModifiedDate", Convert.ToDateTime(dtTemp.Rows[i]["ModifiedDate"].ToString()));

                                        if (dtTemp.Rows[i]["PatchResult"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@PatchResult", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@PatchResult", System.Convert.ToInt32(dtTemp.Rows[i]["PatchResult"].ToString()));

                                        if (dtTemp.Rows[i]["LPathID"].ToString() == "")
                                            cmd.Parameters.AddWithValue("@LPathID", 0);
                                        else
                                            cmd.Parameters.AddWithValue("@LPathID", System.Convert.ToInt32(dtTemp.Rows[i]["LPathID"].ToString()));

                                        // These two fields go in as text, unchanged.
                                        cmd.Parameters.AddWithValue("@PartialPurge", dtTemp.Rows[i]["PartialPurge"].ToString());
                                        cmd.Parameters.AddWithValue("@ProcessStage", dtTemp.Rows[i]["ProcessStage"].ToString());

                                        // The affected-row count is not checked, so a statement
                                        // that runs but inserts nothing is not reported.
                                        cmd.ExecuteNonQuery();
                                    }
                                    catch (Exception ex)
                                    {
                                        log.WriteLog("Excp(InsertPrimaryCatalogforTransBatch_SQL(ExecuteNonQuery)) - " + ex.Message, LOG0, SESSION_LOG, "");
                                    }

                                    cmd.Dispose();
                                }
                            }

                        }
                        catch (Exception ex)
                        {
                            // Errors outside the per-row try, such as a missing source column,
                            // stop the remaining rows, and the method still returns true.
                            log.WriteLog("Excp(InsertPrimaryCatalogforTransBatch_SQL(command)). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                        }
                        finally
                        {
                            // The finally block closes the connection whether the loop finished or
                            // not.
                            conn.Close();
                            conn.Dispose();
                        }

                        try
                        {
                            dtTemp.Dispose();
                        }
                        catch (Exception) { }

                        // True means rows were found and processed, not that all of them were
                        // inserted.
                        return true;
                    }
                    else
                        return false;
                }
            }
            catch (Exception ex)
            {
                log.WriteLog("Excp(InsertPrimaryCatalogforTransBatch_SQL()). Err --- " + ex.Message, LOG0, SESSION_LOG, "");
                return false;
            }
        }

		/// <summary>
		/// The method acts only once IsScanCompleted is true. After that, the first branch whose
		/// counters match takes effect and no later branch is tried. The branches test, in order,
		/// label totals, prepared-versus-transferred counts, a "Cancel" status and a zero
		/// intTotalDBFiles. When a branch finishes, it stops tmrTransfer, clears IsTransStart,
		/// optionally creates the remote folder, sets BCComplete to "True", calls
		/// UpdateBackupStatus, sets isSkipFreeSpaceThreshold and starts tmrSynch.
		/// </summary>
		private void CallSyncProcess()
		{         
            log.WriteLog("Calling CallSyncProcess()...", LOG0, SESSION_LOG, "T");
            // The counters that drive the decisions below are logged first, so the log shows why a
            // call did or did not finish the transfer.
            log.WriteLog("CallSyncProcess() --> IsScanCompleted : " + IsScanCompleted, LOG3, SESSION_LOG, "T");
            log.WriteLog("CallSyncProcess() --> intTotalFilesTransferred : " + intTotalFilesTransferred, LOG3, SESSION_LOG, "T");
            log.WriteLog("CallSyncProcess() --> sBackupProgressStatus : " + sBackupProgressStatus, LOG3, SESSION_LOG, "T");
            log.WriteLog("CallSyncProcess() --> isTransCompleted : " + isTransCompleted, LOG3, SESSION_LOG, "T");
            
            try
            {
                log.WriteLog("CallSyncProcess()...IsScanCompleted = " + IsScanCompleted.ToString(), LOG3, SESSION_LOG, "T");
                
                if (IsScanCompleted == true)
                {
                    log.WriteLog("CallSyncProcess()...intTotalFilesTransferred = " + intTotalFilesTransferred.ToString(), LOG3, SESSION_LOG, "T");
                    log.WriteLog("CallSyncProcess() --> Step1", LOG3, SESSION_LOG, "T");
                    // The first group of branches applies when at least one file was transferred.
                    // The else-if chain from the FilesPrepared == Files_Inserted test covers zero
                    // transferred files.
                    if (intTotalFilesTransferred > 0)
                    {
                        log.WriteLog("CallSyncProcess() --> Step2", LOG3, SESSION_LOG, "T");
                        // The label texts are compared as strings. For example, "120" and "120"
                        // files with "5 MB" and "5 MB" bytes take this branch, while any
                        // difference in text formatting does not. This is the only branch here
                        // that does not wait for isTransCompleted to be set beforehand.
                        if (this.lblFileSelected.Text == this.lblFileTransferred.Text && this.lblBytesPrepared.Text == this.lblBytesTransferred.Text)
                        {
                            log.WriteLog("CallSyncProcess() --> Step3", LOG3, SESSION_LOG, "T");
                            tmrTransfer.Enabled = false;
                            IsTransStart = false;

                            // This branch tests IsC2D, while the other branches test bMDBC2D
                            // before the same remote folder step.
                            if (IsC2D)
                            {
                                // A new TransferLibrary is created when none is held. objTransfer
                                // is set to null at the end of each finishing branch, so a later
                                // call here starts with a new instance.
                                if (objTransfer == null)
                                {
                                    log.WriteLog("objTransfer : null", LOG0, SESSION_LOG, "");
                                    objTransfer = new VelreVel.TransferLibrary();
                                }

                                // The folder named by BackupSet_Info.Next_Extension is created
                                // only after ConnectFTP succeeds and only while IsDirExist is
                                // false. Once it succeeds, the flag stops later calls from
                                // creating it again. A failed connect skips the folder and still
                                // lets the branch finish.
                                if (objTransfer.ConnectFTP() == true)
                                {
                                    if (IsDirExist == false)
                                    {
                                        if (objTransfer.DoMakeDirectory(BackupSet_Info.Next_Extension) == true)
                                        {
                                            IsDirExist = true;
                                        }
                                    }
                                }
                            }

                            isTransCompleted = true;
                            if (isTransCompleted == true)
                            {
                                // The BCComplete value under RKey.QUADAVIO_SETTINGS is written
                                // before UpdateBackupStatus runs.
                                SetRegKeyValue(RKey.QUADAVIO_SETTINGS, "BCComplete", "True");
                                UpdateBackupStatus();
                            }
                            isTransCompleted = true;

                            // Finishing hands control from the transfer to tmrSynch. This branch
                            // and the one at the FilesPrepared == Files_Inserted test also stop
                            // tmr_Progress, while the other branches leave it running.
                            isSkipFreeSpaceThreshold = true;
                            tmrSynch.Enabled = true;
                            tmr_Progress.Enabled = false;
                            objTransfer = null;
                        }
                        else if (System.Convert.ToInt32(objPrepSet.FilesPrepared) + System.Convert.ToInt32(objPrepSet.FilesNotPrepared) >= Counter.Files_Inserted && System.Convert.ToInt32(objPrepSet.FilesPrepared) == intTotalFilesTransferred + intErrorCount)
                        {
                            log.WriteLog("CallSyncProcess() --> Step2", LOG3, SESSION_LOG, "T");
                            // This branch, like the later ones, only finishes when
                            // isTransCompleted is already true. Otherwise the call changes nothing
                            // and returns.
                            if (isTransCompleted == true)
                            {
                                tmrTransfer.Enabled = false;
                                IsTransStart = false;
                                // The remote folder step runs only when bMDBC2D is true, using the
                                // objTransfer instance held at that moment.
                                if (bMDBC2D == true)
                                {
                                    if (objTransfer.ConnectFTP() == true)
                                    {
                                        if (IsDirExist == false)
                                        {
                                            if (objTransfer.DoMakeDirectory(BackupSet_Info.Next_Extension) == true)
                                            {
                                                IsDirExist = true;
                                            }
                                        }
                                    }
                                }

                                isTransCompleted = true;
                                if (isTransCompleted == true)
                                {
                                    SetRegKeyValue(RKey.QUADAVIO_SETTINGS, "BCComplete", "True");
                                    UpdateBackupStatus();
                                }

                                isSkipFreeSpaceThreshold = true;
                                tmrSynch.Enabled = true;
                                objTransfer = null;
                            }
                        }
                        else if (sBackupProgressStatus == "Cancel")
                        {
                            log.WriteLog("CallSyncProcess() --> Step 5", LOG3, SESSION_LOG, "T");
                            if (isTransCompleted == true)
                            {
                                tmrTransfer.Enabled = false;
                                IsTransStart = false;

                                if (bMDBC2D == true)
                                {
                                    if (objTransfer.ConnectFTP() == true)
                                    {
                                        if (IsDirExist == false)
                                        {
                                            if (objTransfer.DoMakeDirectory(BackupSet_Info.Next_Extension) == true)
                                            {
                                                IsDirExist = true;
                                            }
                                        }
                                    }
                                }
                                log.WriteLog("CallSyncProcess() --> Cancelling backup...", LOG3, SESSION_LOG, "T");

                                isTransCompleted = true;
                                if (isTransCompleted == true)
                                {
                                    SetRegKeyValue(RKey.QUADAVIO_SETTINGS, "BCComplete", "True");
                                    UpdateBackupStatus();
                                }

                                isSkipFreeSpaceThreshold = true;
                                tmrSynch.Enabled = true;
                                objTransfer = null;
                            }
                        }
                        else if (intTotalDBFiles == 0)
                        {
                            log.WriteLog("CallSyncProcess() --> Step 6", LOG3, SESSION_LOG, "T");
                            if (isTransCompleted == true)
                            {
                                tmrTransfer.Enabled = false;
                                IsTransStart = false;

                                if (bMDBC2D == true)
                                {
                                    if (objTransfer.ConnectFTP() == true)
                                    {
                                        if (IsDirExist == false)
                                        {
                                            if (objTransfer.DoMakeDirectory(BackupSet_Info.Next_Extension) == true)
                                            {
                                                IsDirExist = true;
                                            }
                                        }
                                    }
                                }
                                log.WriteLog("CallSyncProcess() --> Cancelling backup...", LOG3, SESSION_LOG, "T");

                                isTransCompleted = true;
                                if (isTransCompleted == true)
                                {
                                    SetRegKeyValue(RKey.QUADAVIO_SETTINGS, "BCComplete", "True");
                                    UpdateBackupStatus();
                                }

                                isSkipFreeSpaceThreshold = true;
                                tmrSynch.Enabled = true;
                                objTransfer = null;
                            }
                        }
                    }
                    else if (System.Convert.ToInt32(objPrepSet.FilesPrepared) == Counter.Files_Inserted && System.Convert.ToInt32(objPrepSet.FilesPrepared) == intTotalFilesTransferred)
                    {
                        log.WriteLog("CallSyncProcess() --> Step3", LOG3, SESSION_LOG, "T");
                        if (isTransCompleted == true)
                        {
                            tmrTransfer.Enabled = false;
                            IsTransStart = false;

                            // Unlike the later branches, this one creates a TransferLibrary when
                            // objTransfer is null before connecting.
                            if (bMDBC2D == true)
                            {
                                if (objTransfer == null)
                                {
                                    log.WriteLog("objTransfer : null", LOG0, SESSION_LOG, "");
                                    objTransfer = new VelreVel.TransferLibrary();
                                }

                                if (objTransfer.ConnectFTP() == true)
                                {
                                    if (IsDirExist == false)
                                    {
                                        if (objTransfer.DoMakeDirectory(BackupSet_Info.Next_Extension) == true)
                                        {
                                            IsDirExist = true;
                                        }
                                    }
                                }
                            }

                            isTransCompleted = true;
                            if (isTransCompleted == true)
                            {
                                SetRegKeyValue(RKey.QUADAVIO_SETTINGS, "BCComplete", "True");
                                UpdateBackupStatus();
                            }
                            isTransCompleted = true;

                            isSkipFreeSpaceThreshold = true;
                            tmrSynch.Enabled = true;
                            tmr_Progress.Enabled = false;
                            objTransfer = null;
                        }
                    }
                    else if (System.Convert.ToInt32(objPrepSet.FilesPrepared) + System.Convert.ToInt32(objPrepSet.FilesNotPrepared) >= Counter.Files_Inserted && System.Convert.ToInt32(objPrepSet.FilesPrepared) == intTotalFilesTransferred + intErrorCount)
                    {
                        log.WriteLog("CallSyncProcess() --> Step4", LOG3, SESSION_LOG, "T");
                        if (isTransCompleted == true)
                        {
                            tmrTransfer.Enabled = false;
                            IsTransStart = false;
                            if (bMDBC2D == true)
                            {
                                if (objTransfer.ConnectFTP() == true)
                                {
                                    if (IsDirExist == false)
                                    {
                                        if (objTransfer.DoMakeDirectory(BackupSet_Info.Next_Extension) == true)
                                        {
                                            IsDirExist = true;
                                        }
                                    }
                                }
                            }

                            isTransCompleted = true;
                            if (isTransCompleted == true)
                            {
                                SetRegKeyValue(RKey.QUADAVIO_SETTINGS, "BCComplete", "True");
                                UpdateBackupStatus();
                            }

                            isSkipFreeSpaceThreshold = true;
                            tmrSynch.Enabled = true;
                            objTransfer = null;
                        }
                    }
                    else if (sBackupProgressStatus == "Cancel")
                    {
                        log.WriteLog("CallSyncProcess() --> Step5", LOG3, SESSION_LOG, "T");
                        if (isTransCompleted == true)
                        {
                            tmrTransfer.Enabled = false;
                            IsTransStart = false;

                            if (bMDBC2D == true)
                            {
                                if (objTransfer.ConnectFTP() == true)
                                {
                                    if (IsDirExist == false)
                                    {
                                        if (objTransfer.DoMakeDirectory(BackupSet_Info.Next_Extension) == true)
                                        {
                                            IsDirExist = true;
                                        }
                                    }
                                }
                            }
                            log.WriteLog("CallSyncProcess() --> Cancelling backup...", LOG3, SESSION_LOG, "T");

                            isTransCompleted = true;
                            if (isTransCompleted == true)
                            {
                                SetRegKeyValue(RKey.QUADAVIO_SETTINGS, "BCComplete", "True");
                                UpdateBackupStatus();
                            }

                            isSkipFreeSpaceThreshold = true;
                            tmrSynch.Enabled = true;
                            objTransfer = null;
                        }
                    }
                    else if (intTotalDBFiles == 0)
                    {
                        log.WriteLog("CallSyncProcess() --> Step 7", LOG3, SESSION_LOG, "T");
                        if (isTransCompleted == true)
                        {
                            tmrTransfer.Enabled = false;
                            IsTransStart = false;

                            if (bMDBC2D == true)
                            {
                                if (objTransfer.ConnectFTP() == true)
                                {
                                    if (IsDirExist == false)
                                    {
                                        if (objTransfer.DoMakeDirectory(BackupSet_Info.Next_Extension) == true)
                                        {
                                            IsDirExist = true;
                                        }
                                    }
                                }
                            }
                            log.WriteLog("CallSyncProcess() --> Cancelling backup...", LOG3, SESSION_LOG, "T");

                            isTransCompleted = true;
                            if (isTransCompleted == true)
                            {
                                SetRegKeyValue(RKey.QUADAVIO_SETTINGS, "BCComplete", "True");
                                UpdateBackupStatus();
                            }

                            isSkipFreeSpaceThreshold = true;
                            tmrSynch.Enabled = true;
                            objTransfer = null;
                        }
                    }
                }
            }
            catch (Exception exp)
            {
                // Any exception, such as a failed Convert.ToInt32 on objPrepSet values or a failed
                // FTP call, is only logged. The timers and flags keep whatever values they had
                // reached before the exception.
                log.WriteLog("Error in CallSyncProcess(). Err --- " + exp.Message, LOG0, SESSION_LOG, "");
            }
		}
	}
}
