/*
 * Keeps a FileIndex value in the Catalog table: the 0-based position of the last backslash in each
 * row's full file name. Three routines compute it. update_FileIndex reads rows and writes one
 * UPDATE per row, taking the name from LongPaths256 when a row links there.
 * Update_FileIndex_BackEnd does it in one SQL Server statement. Update_FileIndex_MDB edits batches
 * in a DataSet, paging with lngFileIndexCatID. Rows that BackEnd marks -2 stay negative until
 * FileIndex_Reset sets them to 0, so Reset must run after it. Manager.DBType picks the Access or
 * SQL Server dialect; the other methods add a Delete column and remove an ini file on close.
 */
namespace JalriLin
{
    using Restore.UIControls;
    using System;
    using System.Data;
    using System.Data.OleDb;
    using System.Data.SqlClient;
    using System.Diagnostics;
    using System.IO;
    using System.Net.Mail;
    using System.Net.Mime;
    using System.Security.Principal;
    using System.Windows.Forms;
    using System.Globalization;

    public partial class jalriLin : Form
    {
        private static DataTable dsLongPaths256 = new DataTable();
        private static DataTable dsLongPaths = new DataTable();
        private static int _hook = 0;

        /// <summary>
        /// Adds a BIT column named Delete to Catalog unless one exists. Both branches read only the
        /// schema of "select * from [Catalog]" and count schema rows whose ColumnName is "Delete".
        /// Errors are logged, never rethrown, so a failed ALTER leaves the table unchanged and the
        /// caller is not told.
        /// </summary>
        private void AddColumnToDB()
        {
            int deleteColumnCount = 0;
            Manager.WriteLog("Calling - AddColumnToDB()...", 3);
            if (Manager.DBType == Manager.eDataBaseType.MDB)
            {
                try
                {
                    OleDbCommand alterCommand = new OleDbCommand();
                    if (this.oleDB.State != ConnectionState.Open)
                    {
                        this.oleDB.Open();
                    }
                    using (OleDbCommand schemaCommand = new OleDbCommand("select * from [Catalog]", this.oleDB))
                    {
                        // SchemaOnly returns column metadata without fetching data rows, so the
                        // check costs the same on a large table.
                        using (OleDbDataReader reader = schemaCommand.ExecuteReader(CommandBehavior.SchemaOnly))
                        {
                            DataTable schemaTable = reader.GetSchemaTable();
                            foreach (DataRow row in schemaTable.Rows)
                            {
                                // Only the "ColumnName" field of each schema row is compared; the
                                // match is exact and case-sensitive, so a column named "delete"
                                // would not count and the ALTER would still run.
                                foreach (DataColumn column in schemaTable.Columns)
                                {
                                    if (column.ColumnName == "ColumnName")
                                    {
                                        if (row[column].ToString() == "Delete")
                                        {
                                            deleteColumnCount++;
                                        }
                                    }
                                }
                            }
                        }
                    }
                    if (deleteColumnCount == 0)
                    {
                        // Jet/Access SQL needs the COLUMN keyword here, while the SQL Server
                        // branch below uses plain ADD.
                        string cmdText = "ALTER TABLE [Catalog] ADD COLUMN [Delete] BIT";
                        alterCommand.Connection = this.oleDB;
                        if (this.oleDB.State != ConnectionState.Open)
                        {
                            this.oleDB.Open();
                        }
                        alterCommand.CommandText = cmdText;
                        alterCommand.ExecuteNonQuery();
                    }
                    return;
                }
                catch (Exception exception)
                {
                    Manager.WriteLog("ERROR in AddColumnToDB() - " + exception.Message, 0);
                    return;
                }
            }
            // Reached only when DBType is not MDB, because the MDB branch returns in both its
            // success and error paths.
            try
            {
                SqlCommand alterCommand = new SqlCommand();
                if (this.sqlConn.State != ConnectionState.Open)
                {
                    this.sqlConn.Open();
                }
                using (SqlCommand schemaCommand = new SqlCommand("select * from [Catalog]", this.sqlConn))
                {
                    using (SqlDataReader reader = schemaCommand.ExecuteReader(CommandBehavior.SchemaOnly))
                    {
                        DataTable schemaTable = reader.GetSchemaTable();
                        foreach (DataRow row in schemaTable.Rows)
                        {
                            foreach (DataColumn column in schemaTable.Columns)
                            {
                                if (column.ColumnName == "ColumnName")
                                {
                                    if (row[column].ToString() == "Delete")
                                    {
                                        deleteColumnCount++;
                                    }
                                }
                            }
                        }
                    }
                }
                if (deleteColumnCount == 0)
                {
                    string cmdText = "ALTER TABLE [Catalog] ADD [Delete] BIT";
                    alterCommand.Connection = this.sqlConn;
                    if (this.sqlConn.State != ConnectionState.Open)
                    {
                        this.sqlConn.Open();
                    }
                    alterCommand.CommandText = cmdText;
                    alterCommand.ExecuteNonQuery();
                }
            }
            catch (Exception exception)
            {
                Manager.WriteLog("ERROR in AddColumnToDB() - " + exception.Message);
            }
        }

        /// <summary>
        /// On close, deletes BCRestore.ini from the path made by removing every "backup.mdb" from
        /// _DBPath (a case-sensitive Replace) and passing the rest to Manager.AppendBS. A failure
        /// is only logged, so closing is never blocked.
        /// </summary>
        private void jalriLin_FormClosing(object sender, FormClosingEventArgs e)
        {
            Manager.WriteLog("Calling - jalriLin_FormClosing()...", 3);
            try
            {
                if (File.Exists(Manager.AppendBS(this._DBPath.Replace("backup.mdb", "")) + "BCRestore.ini"))
                {
                    File.Delete(Manager.AppendBS(this._DBPath.Replace("backup.mdb", "")) + "BCRestore.ini");
                }
            }
            catch (Exception exception)
            {
                Manager.WriteLog("Error in jalriLin_FormClosing()" + exception.Message, 0);
            }
        }

        /// <summary>
        /// Fills FileIndex for rows where it is 0 or null by reading their names and sending one
        /// UPDATE per row through set_Data. The per-row try lets one bad row be logged and skipped
        /// while the rest are still processed.
        /// </summary>
        private void update_FileIndex()
        {
            string updateQuery;
            DataTable catalogTable = new DataTable();
            string selectQuery = "";
            string fileName = "";
            int catalogID = 0;
            int fileIndex = 0;
            Manager.WriteLog("Calling - update_FileIndex()...", 3);
            try
            {
                if (Manager.DBType == Manager.eDataBaseType.MDB)
                {
                    // In Access, + yields Null when either side is Null, so a Catalog row with no
                    // LongPaths256 match makes the concatenation Null and IIf falls back to
                    // C.[Filename].
                    selectQuery =
                        "SELECT C.[ID], IIf(IsNull(L.[SourceFolder] + '\\' + L.[SourceFile]), C.[Filename], L.[SourceFolder] + '\\' + L.[SourceFile]) AS [Filename] " +
                        "From SetNames INNER JOIN (LongPaths256 L RIGHT JOIN [Catalog] C ON L.LPathID = C.LPathID) ON SetNames.ID = C.SetNameID " +
                        "Where C.FileIndex = 0 OR C.FileIndex Is Null ";
                }
                else
                {
                    // Uses the long path only when LPathID is positive and Extension and SetNameID
                    // both match the LongPaths256 row; otherwise it keeps Catalog.Filename. The
                    // INNER JOIN on SetNames drops Catalog rows with no matching set.
                    selectQuery =
                        "Select Catalog.[ID], CASE WHEN Catalog.LPathID > 0 AND Catalog.Extension = L.Extension " +
                        "AND Catalog.SetNameID = L.SetNameID THEN (L.SourceFolder + '\\' + L.SourceFile) ELSE Catalog.Filename END AS [FileName] " +
                        "From SetNames INNER JOIN (LongPaths256 L RIGHT JOIN [Catalog] ON L.LPathID = Catalog.LPathID) ON SetNames.ID = Catalog.SetNameID " +
                        "Where Catalog.FileIndex = 0 OR Catalog.FileIndex Is Null ";
                }
                catalogTable = this.get_Data(selectQuery);
                if ((catalogTable != null) && (catalogTable.Rows.Count > 0))
                {
                    for (int i = 0; i < catalogTable.Rows.Count; i++)
                    {
                        fileName = "";
                        catalogID = 0;
                        fileIndex = 0;
                        try
                        {
                            // Reads the "FileName" alias case-insensitively, because DataTable
                            // column lookup by name falls back to a case-insensitive match, so the
                            // MDB alias [Filename] is found too.
                            fileName = Convert.ToString(catalogTable.Rows[i]["FileName"]);
                            if (!string.IsNullOrEmpty(fileName))
                            {
                                if (fileName.Contains(@"\"))
                                {
                                    // Example: "C:\dir\a.txt" gives 6. A name with no backslash
                                    // keeps 0, and so does a name whose only backslash is its
                                    // first character.
                                    fileIndex = fileName.LastIndexOf(@"\");
                                }
                                catalogID = Convert.ToInt32(catalogTable.Rows[i]["ID"] == DBNull.Value ? 0 : Convert.ToInt32(catalogTable.Rows[i]["ID"]));
                                // Rows with a null or non-positive ID, or a FileIndex of 0, get no
                                // UPDATE, so their FileIndex stays 0 or null and the same query
                                // selects them again on the next run.
                                if ((catalogID > 0) && (fileIndex > 0))
                                {
                                    updateQuery = "UPDATE [CATALOG] SET FileIndex = " + fileIndex + " WHERE [ID] = " + catalogID;
                                    this.set_Data(updateQuery);
                                }
                            }
                        }
                        catch (Exception exception)
                        {
                            Manager.WriteLog("Excp(add_FileIndex) - " + exception.Message, 0);
                        }
                    }
                }
            }
            catch (Exception exception)
            {
                Manager.WriteLog("Excp(add_FileIndex) - " + exception.Message, 0);
            }
        }

        /// <summary>
        /// Sets FileIndex in one UPDATE for rows with no long-path link, a non-null name and
        /// FileIndex null or 0; it does the same job as update_FileIndex, but inside SQL Server.
        /// Names without a backslash receive -2, which keeps them negative until FileIndex_Reset
        /// runs.
        /// </summary>
        private void Update_FileIndex_BackEnd()
        {
            Manager.WriteLog("Calling - Update_FileIndex_BackEnd()...", 3);
            string cmdText = "";
            try
            {
                // Worked example for [Filename] 'C:\dir\a.txt': the reversed name has its first
                // backslash at 6, and the length 12 less 6 gives 6, the same 0-based
                // last-backslash index that LastIndexOf returns in the other routines (LEN drops
                // trailing spaces, hence the added '.'). A name with no backslash comes out as -2,
                // which FileIndex_Reset turns back into 0.
                cmdText = "UPDATE [Catalog]  SET FileIndex = (CASE WHEN CHARINDEX('\\',REVERSE([Filename])) = 0 THEN -2 ELSE (LEN([Filename] + '.') - 1 - CHARINDEX('\\',REVERSE([Filename]))) END)  WHERE (LPathID IS NULL OR LPathID = 0) AND ([FileName] IS NOT NULL) AND (FileIndex IS NULL OR FileIndex = 0) ";
                // set_Data's return value is logged as the affected-row count.
                int i = this.set_Data(cmdText);
                Manager.WriteLog("Records affected - " + i, 3);
            }
            catch (Exception exception)
            {
                Manager.WriteLog("Excp(Update_FileIndex_BackEnd) - " + exception.Message, 0);
            }
        }

        /// <summary>
        /// Handles one batch of at most 200000 Catalog rows with ID above lngFileIndexCatID. It
        /// writes LastIndexOf("\\") into FileIndex in memory and saves the changed rows through an
        /// adapter UPDATE that a command builder generates. The query has no ORDER BY, so which
        /// rows form a batch is up to the engine.
        /// </summary>
        private void Update_FileIndex_MDB()
        {
            Manager.WriteLog("Calling - Update_FileIndex_MDB()...", 3);
            try
            {
                Stopwatch sw = new Stopwatch();
                DataSet catalogSet = new DataSet();
                sw.Start();
                string selectCommand = "SELECT Top 200000 ID, Filename, FileIndex FROM [Catalog] WHERE [ID] > " + lngFileIndexCatID;
                Manager.WriteLog("Update_FileIndex_MDB Query - " + selectCommand, 3);
                OleDbConnection oleDBConn = new OleDbConnection();
                oleDBConn.ConnectionString = this._ConnString;
                oleDBConn.Open();
                OleDbCommand command = new OleDbCommand(selectCommand, oleDBConn);
                // A CommandTimeout of 0 makes the command wait with no time limit, so a large
                // batch is not cut off.
                command.CommandTimeout = 0;
                OleDbDataAdapter adap = new OleDbDataAdapter(command);
                Manager.WriteLog("Phase - 1 - " + lngFileIndexCatID);
                try
                {
                    adap.Fill(catalogSet, "Catlog");
                }
                catch (Exception exc)
                {
                    // Rethrowing sends a Fill failure to the outer catch, which logs it and skips
                    // the update phase.
                    throw exc;
                }
                Manager.WriteLog("Phase - 2");
                string fileName = "";
                int fileIndex = 0;
                // An empty batch resets lngFileIndexCatID to 0, so the next call starts again from
                // the first ID.
                if ((catalogSet != null) && (catalogSet.Tables[0].Rows.Count > 0))
                {
                    int i = 0;
                    while (true)
                    {
                        // After the last row the loop saves the batch. The builder wraps
                        // identifiers in brackets, and Update writes only the rows whose FileIndex
                        // was changed.
                        if (i >= catalogSet.Tables[0].Rows.Count)
                        {
                            Manager.WriteLog("Phase - 3");
                            OleDbCommandBuilder commandBuilder = new OleDbCommandBuilder(adap);
                            commandBuilder.QuotePrefix = " [";
                            commandBuilder.QuoteSuffix = "] ";
                            adap.UpdateCommand = commandBuilder.GetUpdateCommand();
                            adap.Update(catalogSet, "Catlog");
                            break;
                        }
                        fileName = Convert.ToString(catalogSet.Tables[0].Rows[i]["FileName"]);
                        if ((!string.IsNullOrEmpty(fileName)) && fileName.Contains("\\"))
                        {
                            try
                            {
                                // The cursor advances only when the batch's last row has a name
                                // containing a backslash; otherwise lngFileIndexCatID keeps its
                                // old value and the next call selects from the same starting ID.
                                if (i == (catalogSet.Tables[0].Rows.Count - 1))
                                {
                                    this.lngFileIndexCatID = Convert.ToInt32(catalogSet.Tables[0].Rows[i]["ID"]);
                                }
                                fileIndex = fileName.LastIndexOf("\\");
                                // The string is stored in the FileIndex column; a conversion
                                // failure is swallowed by the empty catch, leaving that row
                                // unchanged.
                                catalogSet.Tables[0].Rows[i]["FileIndex"] = fileIndex.ToString();
                            }
                            catch
                            {
                            }
                        }
                        i++;
                    }
                }
                else
                {
                    this.lngFileIndexCatID = 0L;
                }
                sw.Stop();
                Manager.WriteLog("Phase - 4 - " + string.Format("{0:0.0} seconds", ((double) sw.ElapsedMilliseconds) / 1000.0));
                // The connection is closed only on the success path; when an exception is thrown
                // it stays open.
                oleDBConn.Close();
            }
            catch (Exception exception)
            {
                Manager.WriteLog("Excp(Update_FileIndex_MDB) - " + exception.Message, 0);
            }
        }

        /// <summary>
        /// Turns every negative FileIndex, such as the -2 written by Update_FileIndex_BackEnd, back
        /// into 0, so those rows again match the FileIndex = 0 filters of the update routines.
        /// </summary>
        private void FileIndex_Reset()
        {
            Manager.WriteLog("Calling - FileIndex_Reset()", 3);
            try
            {
                string cmdText = "UPDATE [Catalog] SET FileIndex = 0 WHERE FileIndex < 0";
                int i = this.set_Data(cmdText);
                Manager.WriteLog("FIR - Records affected - " + i, 3);
            }
            catch (Exception exception)
            {
                Manager.WriteLog("Excp(FileIndex_Reset) - " + exception.Message, 0);
            }
        }

        /// <summary>
        /// The signature takes a hook code and two pointer-sized message arguments and returns an
        /// int.
        /// </summary>
        private delegate int HookProc(int nCode, IntPtr wParam, IntPtr lParam);

        public delegate void IdleDelegate();
    }

    /// <summary>
    /// The constructor leaves cinfo unassigned, so it stays null until something sets it.
    /// </summary>
    internal class clsproperty
    {
        private CultureInfo cinfo;

        public clsproperty()
        {
        }
    }
}
