/*
 * Copies one row of the shared objDTtransfer table into the Catalog table of a SQL Server
 * database. The INSERT is built as text, drops the PatchName and Plugin columns when those cells
 * are empty, and binds each value as a parameter. Empty numeric cells become 0, and date cells are
 * sent as invariant month-first strings. Connection strings are logged only after
 * MaskTransConnectionString has replaced any password. StartTransferThread marks the transfer as
 * Running and runs StartTransfer on a background thread.
 */
using System;
using System.Data.SqlClient;
using System.Globalization;
using System.Net.Sockets;
using System.IO;
using System.Windows.Forms;
using System.Threading;
using Dart.PowerTCP.Ftp;
using System.Security.Cryptography;

namespace VelreVel
{
    public partial class TransferLibrary
    {                                 
        #region Internal Transaction of File
        /// <summary>
        /// count is a row index into objDTtransfer. Returns true only when the row was inserted.
        /// Returns false when the table is null or empty, and also when any step throws, including
        /// an out-of-range index or a missing column.
        /// </summary>
        private bool InsertPrimaryCatalogforServerTransfer_SQL(string sTransConnectionString,int count)
        {
            // Tracing is written only when strNpLog is "True" or "Trans". Errors further down are
            // logged whatever its value.
            if (strNpLog == "True" || strNpLog == "Trans") WriteLogFile("Calling InsertPrimaryCatalogforServerTransfer_SQL().");
            if (strNpLog == "True" || strNpLog == "Trans") WriteLogFile("InsertPrimaryCatalogforServerTransfer_SQL() --> sTransConnectionString : " + MaskTransConnectionString(sTransConnectionString));

            // Declared outside the try so both catch blocks can log the query text. It is still
            // empty if the failure happens before the text is built.
            string strSQL = "";
            try
            {

                using (SqlConnection conTrans = new SqlConnection(sTransConnectionString))
                {

                    // With no rows, no connection is opened and the method falls through to return
                    // false.
                    if (objDTtransfer != null && objDTtransfer.Rows.Count > 0)
                    {
                        conTrans.Open();

                        // The columns are fixed except PatchName and Plugin. The same emptiness
                        // test is repeated for the VALUES list and for the parameters, and all
                        // three must agree or the server rejects the statement. Example: PatchName
                        // empty and Plugin "x" gives "... [Patch], [FullPFolder], [Plugin],
                        // [BackupLocation] ..." with matching @-names.
                        strSQL = "INSERT INTO [Catalog] ([DateStamp], [SetNameID], [Extension], [File], [Restore], [Status], [Attributes], [Filename], [StoreMethod], [StoreName], [OrigSize], [PrepSize], [PrepResult], [TrfResult], [EncryptMethod], [SubFolder], [Patch], ";
                        if (!string.IsNullOrEmpty(objDTtransfer.Rows[count]["PatchName"].ToString()))
                        {
                            strSQL = strSQL + "[PatchName], ";
                        }
                        strSQL = strSQL + "[FullPFolder], ";
                        if (!string.IsNullOrEmpty(objDTtransfer.Rows[count]["Plugin"].ToString()))
                        {
                            strSQL = strSQL + "[Plugin], ";
                        }
                        strSQL = strSQL + "[BackupLocation], [DependentFolder], [DependentSN], [ModifiedDate], [PatchResult], [LPathID], [PartialPurge], [ProcessStage], [FileIndex], [FileVersion])";
                        strSQL = strSQL + " Values (@DateStamp, @SetNameID, @Extension, @File, @Restore, @Status, @Attributes, @Filename, @StoreMethod, @StoreName, @OrigSize, @PrepSize, @PrepResult, @TrfResult, @EncryptMethod, @SubFolder, @Patch, ";
                        if (!string.IsNullOrEmpty(objDTtransfer.Rows[count]["PatchName"].ToString()))
                        {
                            strSQL = strSQL + "@PatchName, ";
                        }
                        strSQL = strSQL + "@FullPFolder, ";
                        if (!string.IsNullOrEmpty(objDTtransfer.Rows[count]["Plugin"].ToString()))
                        {
                            strSQL = strSQL + "@Plugin, ";
                        }
                        strSQL = strSQL + "@BackupLocation, @DependentFolder, @DependentSN, @ModifiedDate, @PatchResult, @LPathID, @PartialPurge, @ProcessStage, @FileIndex, @FileVersion)";

                        if (strNpLog == "True" || strNpLog == "Trans") WriteLogFile("InsertPrimaryCatalogforTransBatch_SQL() --> query : " + strSQL);
                        
                        using (SqlCommand insertCommand = new SqlCommand(strSQL, conTrans))
                        {
                            
                            try
                            {

                                // The cell text is parsed with Convert.ToDateTime under the
                                // current culture. It is then sent as a string in "MM/dd/yyyy
                                // h:mm:ss tt" form (month first, 12-hour clock with AM/PM), so the
                                // server does the final conversion. An empty or unparsable cell
                                // throws, and the inner catch then returns false.
                                insertCommand.Parameters.AddWithValue("@DateStamp", Convert.ToDateTime(objDTtransfer.Rows[count]["DateStamp"].ToString()).ToString("MM/dd/yyyy h:mm:ss tt", CultureInfo.InvariantCulture));

                                // Pattern used for every numeric column: empty text becomes 0,
                                // anything else goes through Convert.ToInt32. A DBNull cell's
                                // ToString() is empty, so null cells also map to 0. Non-numeric
                                // text throws and aborts the insert.
                                if (objDTtransfer.Rows[count]["SetNameID"].ToString() == "") insertCommand.Parameters.AddWithValue("@SetNameID", 0); else insertCommand.Parameters.AddWithValue("@SetNameID", Convert.ToInt32(objDTtransfer.Rows[count]["SetNameID"].ToString()));
                                insertCommand.Parameters.AddWithValue("@Extension", objDTtransfer.Rows[count]["Extension"].ToString());
                                insertCommand.Parameters.AddWithValue("@File", objDTtransfer.Rows[count]["File"].ToString());
                                // Restore is always inserted as 0, whatever the row holds.
                                insertCommand.Parameters.AddWithValue("@Restore", 0);
                                if (objDTtransfer.Rows[count]["Status"].ToString() == "") insertCommand.Parameters.AddWithValue("@Status", 0); else insertCommand.Parameters.AddWithValue("@Status", Convert.ToInt32(objDTtransfer.Rows[count]["Status"].ToString()));

                                insertCommand.Parameters.AddWithValue("@Attributes", objDTtransfer.Rows[count]["Attributes"].ToString());
                                insertCommand.Parameters.AddWithValue("@Filename", objDTtransfer.Rows[count]["Filename"].ToString());
                                if (objDTtransfer.Rows[count]["StoreMethod"].ToString() == "") insertCommand.Parameters.AddWithValue("@StoreMethod", 0); else insertCommand.Parameters.AddWithValue("@StoreMethod", Convert.ToInt32(objDTtransfer.Rows[count]["StoreMethod"].ToString()));

                                insertCommand.Parameters.AddWithValue("@StoreName", objDTtransfer.Rows[count]["StoreName"].ToString());

                                // The sizes are parsed as Int64, so values beyond the Int32 range
                                // are kept. The empty case still binds an int 0.
                                if (objDTtransfer.Rows[count]["OrigSize"].ToString() == "") insertCommand.Parameters.AddWithValue("@OrigSize", 0); else insertCommand.Parameters.AddWithValue("@OrigSize", Convert.ToInt64(objDTtransfer.Rows[count]["OrigSize"].ToString()));

                                if (objDTtransfer.Rows[count]["PrepSize"].ToString() == "") insertCommand.Parameters.AddWithValue("@PrepSize", 0); else insertCommand.Parameters.AddWithValue("@PrepSize", Convert.ToInt64(objDTtransfer.Rows[count]["PrepSize"].ToString()));
                                if (objDTtransfer.Rows[count]["PrepResult"].ToString() == "") insertCommand.Parameters.AddWithValue("@PrepResult", 0); else insertCommand.Parameters.AddWithValue("@PrepResult", Convert.ToInt32(objDTtransfer.Rows[count]["PrepResult"].ToString()));
                                if (objDTtransfer.Rows[count]["TrfResult"].ToString() == "") insertCommand.Parameters.AddWithValue("@TrfResult", 0); else insertCommand.Parameters.AddWithValue("@TrfResult", Convert.ToInt32(objDTtransfer.Rows[count]["TrfResult"].ToString()));

                                if (objDTtransfer.Rows[count]["EncryptMethod"].ToString() == "") insertCommand.Parameters.AddWithValue("@EncryptMethod", 0); else insertCommand.Parameters.AddWithValue("@EncryptMethod", Convert.ToInt32(objDTtransfer.Rows[count]["EncryptMethod"].ToString()));

                                insertCommand.Parameters.AddWithValue("@SubFolder", objDTtransfer.Rows[count]["SubFolder"].ToString());
                                if (objDTtransfer.Rows[count]["Patch"].ToString() == "") insertCommand.Parameters.AddWithValue("@Patch", 0); else insertCommand.Parameters.AddWithValue("@Patch", Convert.ToInt32(objDTtransfer.Rows[count]["Patch"].ToString()));

                                // Added only when the column was included above. Binding a
                                // parameter the statement does not name would leave the two lists
                                // out of step.
                                if (!string.IsNullOrEmpty(objDTtransfer.Rows[count]["PatchName"].ToString()))
                                {
                                    insertCommand.Parameters.AddWithValue("@PatchName", objDTtransfer.Rows[count]["PatchName"].ToString());
                                }
                                insertCommand.Parameters.AddWithValue("@FullPFolder", objDTtransfer.Rows[count]["FullPFolder"].ToString());

                                if (!string.IsNullOrEmpty(objDTtransfer.Rows[count]["Plugin"].ToString()))
                                {
                                    insertCommand.Parameters.AddWithValue("@Plugin", objDTtransfer.Rows[count]["Plugin"].ToString());
                                }

                                insertCommand.Parameters.AddWithValue("@BackupLocation", objDTtransfer.Rows[count]["BackupLocation"].ToString());
                                insertCommand.Parameters.AddWithValue("@DependentFolder", objDTtransfer.Rows[count]["DependentFolder"].ToString());
                                insertCommand.Parameters.AddWithValue("@DependentSN", objDTtransfer.Rows[count]["DependentSN"].ToString());

                                // Same parse-then-format path as DateStamp, with the same failure
                                // on empty text.
                                insertCommand.Parameters.AddWithValue("@ModifiedDate", Convert.ToDateTime(objDTtransfer.Rows[count]["ModifiedDate"].ToString()).ToString("MM/dd/yyyy h:mm:ss tt", CultureInfo.InvariantCulture));

                                if (objDTtransfer.Rows[count]["PatchResult"].ToString() == "") insertCommand.Parameters.AddWithValue("@PatchResult", 0); else insertCommand.Parameters.AddWithValue("@PatchResult", Convert.ToInt32(objDTtransfer.Rows[count]["PatchResult"].ToString()));

                                if (objDTtransfer.Rows[count]["LPathID"].ToString() == "") insertCommand.Parameters.AddWithValue("@LPathID", 0); else insertCommand.Parameters.AddWithValue("@LPathID", Convert.ToInt32(objDTtransfer.Rows[count]["LPathID"].ToString()));

                                // PartialPurge and ProcessStage are passed as text, without
                                // conversion.
                                insertCommand.Parameters.AddWithValue("@PartialPurge", objDTtransfer.Rows[count]["PartialPurge"].ToString());
                                insertCommand.Parameters.AddWithValue("@ProcessStage", objDTtransfer.Rows[count]["ProcessStage"].ToString());

                                // lPathID is worked out apart from the @LPathID parameter. Here
                                // zero and negative values collapse to 0, while @LPathID keeps the
                                // raw number.
                                int lPathID=0;
                                // DirectoryName is the path without the file name. For
                                // C:\Data\a.txt it is C:\Data, which has length 7. An empty or
                                // malformed path makes FileInfo throw, and the insert returns
                                // false.
                                FileInfo file = new FileInfo(objDTtransfer.Rows[count]["FileName"].ToString());
                                String strSMDest = file.DirectoryName;

                                // A conversion error here is logged and treated as 0 instead of
                                // failing the insert.
                                try
                                {
                                    if (objDTtransfer.Rows[count]["LPathID"].ToString() == "") lPathID = 0;
                                    else if (Convert.ToInt32(objDTtransfer.Rows[count]["LPathID"].ToString()) > 0) lPathID = Convert.ToInt32(objDTtransfer.Rows[count]["LPathID"].ToString());
                                    else lPathID = 0;
                                }
                                catch (Exception ex)
                                {
                                    WriteLogFile("Excp(InsertPrimaryCatalogforServerTransfer_SQL(LPathID)). Ex -- " + ex.Message.ToString());
                                    lPathID = 0;
                                }

                                // FileIndex is 0 when the row has a positive LPathID. Otherwise it
                                // is the directory path's length. Example: LPathID empty and
                                // Filename C:\Data\a.txt gives FileIndex 7.
                                if (lPathID > 0) insertCommand.Parameters.AddWithValue("@FileIndex", 0);
                                else
                                {
                                    insertCommand.Parameters.AddWithValue("@FileIndex", strSMDest.Length);
                                }

                                // strVersion is instance state, so every row inserted through this
                                // object carries the same FileVersion.
                                insertCommand.Parameters.AddWithValue("@FileVersion",strVersion);

                                // Only the execution is serialized on this instance. The command
                                // text and parameters are built outside the lock, so concurrent
                                // callers on the same object run their inserts one at a time.
                                // CommandTimeout is in seconds.
                                lock (this)
                                {
                                    insertCommand.CommandTimeout = intCommandTimeOut;
                                    insertCommand.ExecuteNonQuery();
                                }
                                insertCommand.Dispose();
                            }
                            catch (Exception ex)
                            {
                                // The message, masked connection string and query are logged, then
                                // the method returns false. The using blocks still dispose the
                                // command and the connection.
                                WriteLogFile("Excp(InsertPrimaryCatalogforServerTransfer_SQL()). Ex -- " + ex.Message.ToString());
                                WriteLogFile("InsertPrimaryCatalogforServerTransfer_SQL() --> Trans. ConnectionString : " + MaskTransConnectionString(sTransConnectionString));
                                WriteLogFile("InsertPrimaryCatalogforServerTransfer_SQL() --> Query : " + strSQL);
                                return (false);
                            }
                        }
                        // A failure while closing is only logged. The insert has already run, so
                        // the method still reports true.
                        try
                        {
                            conTrans.Close();
                            conTrans.Dispose();
                        }
                        catch (Exception ex)
                        {
                            WriteLogFile("Excp(InsertPrimaryCatalogforServerTransfer_SQL(con.Close)). Exx -- " + ex.Message.ToString());
                        }
                        return (true);
                    }
                    // Reached only when objDTtransfer is null or has no rows.
                    return (false);
                }
            }
            catch (Exception ex)
            {
                // Covers failures outside the command block, such as conn.Open(), a bad row index,
                // or a missing PatchName or Plugin column while building the text.
                WriteLogFile("Excp(InsertPrimaryCatalogforServerTransfer_SQL()).. Ex -- " + ex.Message.ToString());
                WriteLogFile("InsertPrimaryCatalogforServerTransfer_SQL() --> Trans. ConnectionString : " + MaskTransConnectionString(sTransConnectionString));
                WriteLogFile("InsertPrimaryCatalogforServerTransfer_SQL() --> Query : " + strSQL);
                return false;
            }

        }

        /// <summary>
        /// Parses the string with SqlConnectionStringBuilder, treating null as empty, and replaces
        /// a non-empty password with asterisks. The returned text is rebuilt by the builder, so
        /// keyword spelling or order may differ from the input. Anything the builder cannot parse
        /// yields a fixed placeholder, so an unparsed string is never returned.
        /// </summary>
        private static string MaskTransConnectionString(string sConnectionString)
        {
            try
            {
                SqlConnectionStringBuilder builder = new SqlConnectionStringBuilder(sConnectionString ?? "");
                if (!string.IsNullOrEmpty(builder.Password)) builder.Password = "*****";
                return builder.ConnectionString;
            }
            catch (Exception)
            {
                return "(not shown)";
            }
        }

       
        #endregion
        
        /// <summary>
        /// The status is set before the thread starts, so readers see "Running" as soon as this
        /// returns. IsBackground means the thread does not keep the process alive at exit. The
        /// catch covers only creating and starting the thread: exceptions inside StartTransfer
        /// surface on the new thread, not here.
        /// </summary>
        public void StartTransferThread()
        {
            try
            {
                ST_TransferStatus = "Running";
                SR_TransferThread = new Thread(() => { StartTransfer(); });
                SR_TransferThread.IsBackground = true;
                SR_TransferThread.Start();
            }
            catch (Exception ex)
            {
                WriteLogFile("Excp(StartTransferThread()). Ex -- " + ex.Message.ToString());
            }

        }
    }
}
