/*
 * Marks backup catalog rows for a restore and builds the queries that feed restore batches,
 * against either an Access (OleDb) or a SQL Server catalog database. UpdateDB_For_RestoreAll acts
 * only on the first batch of a restore-all run. It flags one row per file name, counts the flagged
 * rows and their bytes into Manager's static totals and the labels, then starts batch processing.
 * RestoreQuery_OPTIMIZED_VIEWS recreates the FullCatalog view on the first batch, then turns set,
 * date and name-mask filters into a WHERE clause and returns a reader over the next batch of
 * flagged rows. State is shared through Manager's static fields, the oleDB connection and
 * _ConnString, and most failures are only logged.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.Data.SqlClient;
using System.Data.OleDb;
using Microsoft.VisualBasic;
using System.IO;
using Microsoft.VisualBasic.CompilerServices;

namespace Restore.UIControls
{
	public partial class NGRestoreUI : UserControl
	{
		#region form functions
		#region SQL Server Functions

		/// <summary>
		/// Runs the same catalog join that defines the FullCatalog view as a non-query on the
		/// shared oleDB connection, opening it first if needed. Any exception is logged and
		/// swallowed.
		/// </summary>
		private void AlterFullCatalog()
		{
			try {
				Manager.WriteLog("CALLING AlterFullCatalog()...");
				// The RIGHT JOIN keeps catalog rows that have no LongPaths256 entry. In those rows
				// the folder-plus-file concatenation is null, so OrigName falls back to the
				// catalog Filename.
				string qs = "SELECT C.ID, C.DateStamp, C.SetNameID, C.Extension, C.[File], C.[Restore], C.[Delete], C.Status, C.Attributes, C.Filename, C.StoreMethod, C.StoreName, C.LongPathID, C.OrigSize, C.PrepSize, C.TrfResult, C.PrepResult, C.Patch, C.FullPFolder, IIf(IsNull(LP.[SourceFolder] + '' + LP.[SourceFile]),[Filename],LP.[SourceFolder] + '' + LP.[SourceFile]) AS OrigName, SN.Name AS SetName, C.SubFolder, C.EncryptMethod, C.Plugin, C.ModifiedDate, C.PatchName, C.DependentFolder, C.BackupLocation, C.LPathID, C.FileIndex, LP.[SourceFolder] AS [SourceFolder], LP.[SourceFile] AS [SourceFile], C.[FileIndex] AS FileIndex FROM SetNames SN INNER JOIN (LongPaths256 LP RIGHT JOIN [Catalog] C ON LP.LPathID = C.LPathID) ON SN.ID = C.SetNameID";
				Manager.WriteLog("QUERY - " + qs);

				OleDbCommand cmd = new OleDbCommand();

				cmd.CommandText = qs;
				cmd.Connection = this.oleDB;

				if (cmd.Connection.State != ConnectionState.Open)
					cmd.Connection.Open();

				cmd.ExecuteNonQuery();
			} catch (Exception ex) {
				Manager.WriteLog("Excp(AlterFullCatalog) - " + ex.Message);
			};
		}

		/// <summary>
		/// Does nothing unless a restore-all run is active and this is the first batch
		/// (ENH_Current_Batch == 0). The EventArgs is only passed on to Start_ENH_Batch.
		/// </summary>
		public void UpdateDB_For_RestoreAll(string sFilters, EventArgs e)
		{
			try {
				Manager.WriteLog("CALLING UpdateDB_For_RestoreAll()...");
				if (Manager.ENH_RestoreAll && Manager.ENH_Current_Batch == 0) {
					// shrink backup database to optimize query resources
					if (Manager.DBType == (int)Manager.dbType.MSSQL)
						this.Shrink_DB();

					AddStatus("Updating Database, Please wait...");
					Application.DoEvents();

					int retval = 0;
					string qs = "";

					// A null sFilters throws on Trim, and the outer handler logs it, so no rows
					// are marked.
					if (!string.IsNullOrEmpty(sFilters.Trim())) {
						// The Access query reads the FullCatalog view aliased FC, while SQL Server
						// reads Catalog aliased C, so the Status = 2 prefix uses the matching
						// alias. For example, "C.[SetNameID] = 3" becomes " WHERE C.[Status] = 2
						// AND C.[SetNameID] = 3".
						if (Manager.DBType == (int)Manager.dbType.ACCESS)
							sFilters = " WHERE FC.[Status] = 2 AND " + sFilters;
						else
							sFilters = " WHERE C.[Status] = 2 AND " + sFilters;
					}

					// The enclosing condition already requires ENH_RestoreAll, so this plugin
					// filter is always added. With an empty sFilters it opens the WHERE clause
					// itself, and no Status = 2 condition is applied.
					if (Manager.ENH_RestoreAll) {
						if (sFilters.Contains("WHERE"))
							sFilters += "  AND ((PlugIn IS NULL) OR (PlugIn = '')) ";
						else
							sFilters += "  WHERE ((PlugIn IS NULL) OR (PlugIn = '')) ";
					}

					// Access marks rows with -1 and keeps the Last ID per OrigName. SQL Server
					// marks rows with 1 and keeps the MAX ID per Filename. Either way, each file
					// name gets one flagged row.
					if (Manager.DBType == (int)Manager.dbType.ACCESS) {
						qs = "UPDATE [CATALOG] SET [RESTORE] = -1 WHERE [ID] IN " +
							" (SELECT Last(FC.ID) AS ID FROM FullCatalog FC " + sFilters + " GROUP BY FC.OrigName) ";
					} else {
						qs = "UPDATE [CATALOG] SET [RESTORE] = 1 WHERE [ID] IN " +
							" (SELECT MAX([ID]) FROM [CATALOG] C " + sFilters + " GROUP BY C.[Filename]) ";
					}

					Manager.WriteLog("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx");
					Manager.WriteLog("QUERY(Update) - " + qs);

					try {
						Application.DoEvents();

						if (Manager.DBType == (int)Manager.dbType.ACCESS) {
							// The Access path opens its own connection from _ConnString instead of
							// the shared oleDB connection. It does not read the update count, so
							// only the SQL Server path logs how many rows were updated.
							using (OleDbConnection connection = new OleDbConnection(_ConnString)) {
								OleDbCommand command = new OleDbCommand(qs, connection);
								connection.Open();
								command.ExecuteNonQuery();
								connection.Close();
								command = null;
							}
							Application.DoEvents();
						} else {
							using (SqlConnection connection = new SqlConnection(_ConnString)) {
								SqlCommand command = new SqlCommand(qs, connection);
								// A CommandTimeout of 0 removes the time limit, so a long update
								// over a large catalog is not cut off.
								command.CommandTimeout = 0;
								connection.Open();
								retval = command.ExecuteNonQuery();
								Manager.WriteLog("Updated : " + retval + " record(s).");
								connection.Close();
								command = null;
							}
							Application.DoEvents();
						}
					} catch (Exception ex) {
						Manager.WriteLog("Excp(Update) - " + ex.Message);
					};

					Manager.WriteLog("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx");
					try {
						// Both flag values are accepted, so the count covers rows marked by either
						// database path.
						qs = "Select COUNT(*) As [Files], Sum(OrigSize) As [Bytes] FROM [Catalog] " +
							"WHERE (([Restore] = 1) OR ([Restore] = -1))";

						DataTable dt = new DataTable();
						dt = get_Data(qs);

						if (dt != null && dt.Rows.Count > 0) {
							long sCnt = 0;
							double sSize = 0;
							string sCountOrSize = "";

							// Convert.ToString turns a DBNull into an empty string. When nothing
							// matches, the Sum is null, so sSize stays 0 instead of failing to
							// convert.
							sCountOrSize = Convert.ToString(dt.Rows[0]["Files"]);
							if (!string.IsNullOrEmpty(sCountOrSize)) {
								sCnt = Convert.ToInt64(sCountOrSize);
							}

							sCountOrSize = Convert.ToString(dt.Rows[0]["Bytes"]);
							if (!string.IsNullOrEmpty(sCountOrSize)) {
								sSize = Convert.ToInt64(sCountOrSize);
							}

							Manager.ENH_Total_Files_Count = sCnt;
							Manager.ENH_Total_Bytes_Count = Manager.FileSize(sSize);

							this.lblFilesSelected.Text = sCnt.ToString();
							this.lblBytesSelected.Text = Manager.FileSize(sSize);
							Manager.RES_Total_Bytes_Selected = sSize;
							lblFilesSelected.Visible = true;
							lblBytesSelected.Visible = true;

							// Batches start only when at least one file was flagged. Otherwise the
							// status line reports that no files are selected.
							if (Manager.ENH_Total_Files_Count > 0)
								Start_ENH_Batch("", iBatchSize, e);
							else {
								AddStatus("No Files Selected.");
								Manager.WriteLog("No Files Selected.", 0);
							}
						}
					} catch (Exception ex) {
						Manager.WriteLog("Excp(Count) - " + ex.Message);
					};
				}
			} catch (Exception ex) {
				Manager.WriteLog("Excp(UpdateDB_For_RestoreAll) - " + ex.Message);
			}
		}

		/// <summary>
		/// Returns true only when a stored procedure (sysobjects type 'P') with the given name
		/// exists in the SQL Server database. The name is passed as a parameter, and a null name
		/// becomes an empty string. Any error is logged and yields false.
		/// </summary>
		private bool check_SP_Exist(string spName)
		{
			string qs = "";
			bool exists = false;
			try {
				qs = "IF EXISTS (SELECT * FROM sysobjects WHERE type = 'P' AND name = @spName) " +
						"BEGIN SELECT 1 END ELSE BEGIN SELECT 0 END";

				SqlConnection connection = new SqlConnection(_ConnString);
				SqlCommand cmd = new SqlCommand(qs, connection);
				cmd.Parameters.AddWithValue("@spName", (object)spName ?? string.Empty);
				connection.Open();

				if (Convert.ToInt16(cmd.ExecuteScalar()) > 0)
					exists = true;
				connection.Close();
				cmd = null;
			} catch (Exception ex) {
				Manager.WriteLog("Error in QUERY 1 - " + ex.Message);
			};

			return exists;
		}
		#endregion
		#region OPTIMIZED VIEWS

		/// <summary>
		/// Returns an open reader on the shared oleDB connection for the next restore batch, or
		/// null when its query fails. The caller owns the reader. Views are dropped and recreated
		/// only on the first batch, so later calls reuse the views and flags set then.
		/// </summary>
		private OleDbDataReader RestoreQuery_OPTIMIZED_VIEWS(long lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom, DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch, string sBackupLocation)
		{
			Manager.ENH_Batch = true;
			string sFilenameFilter = "";
			string sPattern = "";

			// DateFilter
			string sDateFilter = "";
			// InSpec
			string sInSpec = null;
			// InSpecWhere
			string sInSpecWhere = null;

			// SetWhere
			string sSetWhere = null;

			// ViewName
			string sViewName = null;
			OleDbCommand objRestoreQuery = new OleDbCommand();
			OleDbDataReader objRestoreData = null;

			string sSql = null;

			string sWhere = null;

			string StatusCheck = null;
			// Dates are formatted with the en-US culture so they come out month first inside
			// Access # date literals.
			System.Globalization.CultureInfo enUS = new System.Globalization.CultureInfo("en-US");
			Manager.WriteLog("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx");
			Manager.WriteLog("CALLING RestoreQuery_OPTIMIZED_VIEWS(UI)...");
			Manager.WriteLog("ENH_Current_Batch : " + Manager.ENH_Current_Batch.ToString());


			// Dropping and creating the view are separate try blocks. A drop that fails, for
			// example because the view is absent, is logged and does not stop the CREATE VIEW.
			if (Manager.ENH_Current_Batch == 0) {
				objRestoreQuery.Connection = this.oleDB;

				try {
					DeleteQuery("FullCatalog");
				} catch (Exception ex1) {
					Manager.WriteLog("Error - " + ex1.Message);
				}

				try {
					sSql = "SELECT C.ID, C.DateStamp, C.SetNameID, C.Extension, C.[File], C.[Restore], C.[Delete], C.Status, C.Attributes, C.Filename, " +
						"C.StoreMethod, C.StoreName, C.LongPathID, C.OrigSize, C.PrepSize, C.TrfResult, C.PrepResult, C.Patch, C.FullPFolder, " +
						"IIf(IsNull(LP.[SourceFolder] + '' + LP.[SourceFile]),[Filename],LP.[SourceFolder] + '' + LP.[SourceFile]) AS OrigName, " +
						"SN.Name AS SetName, C.SubFolder, C.EncryptMethod, C.Plugin, C.ModifiedDate, C.PatchName, C.DependentFolder, C.BackupLocation, C.LPathID, " +
						"C.FileIndex, LP.[SourceFolder] AS [SourceFolder], LP.[SourceFile] AS [SourceFile], C.[FileIndex] AS FileIndex " +
						"FROM SetNames SN INNER JOIN (LongPaths256 LP RIGHT JOIN [Catalog] C ON LP.LPathID = C.LPathID) ON SN.ID = C.SetNameID";

					objRestoreQuery.CommandText = "CREATE VIEW FullCatalog AS " + sSql;
					Manager.WriteLog("QUERY 0 - " + objRestoreQuery.CommandText);

					if (objRestoreQuery.Connection.State != ConnectionState.Open) {
						objRestoreQuery.Connection.Open();
					}

					objRestoreQuery.ExecuteNonQuery();
				} catch (Exception ex0) {
					Manager.WriteLog("Excp(0) - " + ex0.Message);
				}
			}

			Manager.WriteLog("sMask - " + sMask);
			// A mask of "-1" returns every already-queued row (Restore = -1, Status = 2) from
			// FullCatalog, with no other filters and no batch size limit.
			if (sMask == "-1") {
				//Select the queued files
				try {
					objRestoreQuery.Connection = this.oleDB;
					objRestoreQuery.CommandText = "SELECT * FROM FullCatalog WHERE [Restore] = -1 AND [Status] = 2";
					Manager.WriteLog("QUERY 1 - " + objRestoreQuery.CommandText);

					if (objRestoreQuery.Connection.State != ConnectionState.Open) {
						objRestoreQuery.Connection.Open();
					}

					objRestoreData = objRestoreQuery.ExecuteReader();
				} catch (Exception ex) {
					// bLoadCustom selects the localized text from the language file, with the
					// English strings as defaults.
					if (bLoadCustom) {
						MessageBox.Show(getcultureText(langfile, "NGRestore", "sMsg50", "Error in Restore File Selection , Error:") + ex.Message + " " + getcultureText(langfile, "NGRestore", "sMsg39", "in RestoreQuery(Mask:-1)"));
					} else {
						MessageBox.Show("Error in Restore File Selection , Error:" + ex.Message + " in RestoreQuery(Mask:-1)");
					}

				}
			} else {

				objRestoreQuery.Connection = this.oleDB;

				try {
					// On the first batch, the four derived views are dropped so they can be
					// rebuilt from the current filters.
					if (Manager.ENH_Current_Batch == 0) {
						DeleteQuery("qryGetLatestBySet");
						DeleteQuery("qryGetLatest");
						DeleteQuery("FullCatalogBySet");
						DeleteQuery("FullCatalogLatest");
					}
				} catch (Exception ex1) {
					Manager.WriteLog("Error - " + ex1.Message);
				}

				try {
					Manager.WriteLog("LatestOnly   - " + bLatestOnly);
					Manager.WriteLog("SetID Filter - " + lngSetID);

					string _SetForm = "";
					sViewName = "FullCatalog";
					// With bLatestOnly, the batch reads FullCatalogLatest, which groups
					// FullCatalog by OrigName and takes the Last value of each column. This keeps
					// one version of each file.
					if (bLatestOnly) {
						_SetForm = "";
						sViewName = "FullCatalogLatest";
						// Query to create View for Latest Backup Files only.
						if (Manager.ENH_Current_Batch == 0) {
							DeleteQuery(_SetForm);
							if (intDBType == (int)Manager.dbType.ACCESS) {
								sSql = "SELECT Last(FC.OrigName) AS OrigName, Last(FC.DateStamp) AS DateStamp, Last(FC.ID) AS ID, Last(FC.SetNameID) AS SetNameID, Last(FC.Extension) AS Extension, Last(FC.File) AS File, Last(FC.[Restore]) AS [Restore], Last(FC.OrigSize) AS OrigSize, Last(FC.Status) AS Status, Last(FC.PrepSize) AS PrepSize, Last(FC.Attributes) AS Attributes, Last(FC.Filename) AS Filename, Last(FC.StoreMethod) AS StoreMethod, Last(FC.StoreName) AS StoreName, Last(FC.LPathID) AS LPathID, Last(FC.SetName) AS SetName, Last(FC.SubFolder) AS SubFolder, Last(FC.FullPFolder) AS FullPFolder, Last(FC.[PLUGIN]) AS Plugin, Last(FC.PatchName) AS PatchName, Last(FC.DependentFolder) as DependentFolder, Last(FC.Patch) AS Patch, Last(FC.EncryptMethod) AS EncryptMethod FROM FullCatalog FC WHERE FC.Status = 2 ";
							}
							sSql += "GROUP BY FC.OrigName";

							objRestoreQuery.CommandText = "CREATE VIEW " + sViewName + " AS " + sSql;
							Manager.WriteLog("QUERY 1 - " + objRestoreQuery.CommandText);

							if (objRestoreQuery.Connection.State != ConnectionState.Open) {
								objRestoreQuery.Connection.Open();
							}

							try {
								objRestoreQuery.ExecuteNonQuery();
							} catch (Exception ex1) {
								Manager.WriteLog("Excp(1) - " + ex1.Message);
							}
						}
					}

					// "Before Date" keeps rows on or before dtFrom. Other modes start with
					// DateStamp >= dtFrom. "Between Dates" adds an upper bound of dtTo. "On Date"
					// replaces the whole filter with DateStamp <= dtFrom plus one day, so only
					// that upper bound remains.
					if (!bAllDate) {
						if (sDateSearch == "Before Date") {
							sDateFilter = _SetForm + "[DateStamp] <= #" + dtFrom.ToString(enUS) + "# ";
						} else {
							if (dtFrom.ToString() != null) {
								sDateFilter = " (" + _SetForm + "[DateStamp] >= #" + dtFrom.ToString(enUS) + "#) ";
							}
							if (sDateSearch == "Between Dates") {
								if (dtTo.ToString() != null) {
									sDateFilter += " AND (" + _SetForm + "[DateStamp] <= #" + dtTo.ToString(enUS) + "#) ";
								}
							} else if (sDateSearch == "On Date") {
								dtTo = dtFrom.AddDays(1);
								sDateFilter = _SetForm + "[DateStamp] <= #" + dtTo.ToString(enUS) + "# ";
							}
						}
					}

					// A set ID of 0 means no set filter.
					if (lngSetID != 0) {
						sSetWhere = "(" + _SetForm + "[SetNameID] = " + lngSetID + ")";
					} else {
						sSetWhere = null;
					}

					if (sInSpec != null) {
						sInSpecWhere = "(" + _SetForm + "[Extension] " + sInSpec + ")";
					}

					// The mask is split on ';', and single quotes are doubled for the SQL literal.
					// Empty, "*.*" and "*" items add nothing. Other items lose their asterisks and
					// become substring matches. For example, "*.docx;report" gives ([OrigName]
					// Like '%.docx%') OR ([OrigName] Like '%report%').
					foreach (string _Filter in sMask.Split(';')) {
						string sMaskItem = _Filter;
						sMaskItem = sMaskItem.Replace("'", "''");
						if (sMaskItem == "" || sMaskItem == "*.*" || sMaskItem == "*") {
						} else {
							if (sMaskItem.IndexOf('*') >= 0) {
								sPattern = sMaskItem.Replace("*", "");
								if (!string.IsNullOrEmpty(sFilenameFilter))
									sFilenameFilter = sFilenameFilter + " OR ";
								sFilenameFilter = sFilenameFilter + "(" + _SetForm + "[OrigName] Like '%" + sPattern + "%')";
							} else {
								if (!string.IsNullOrEmpty(sFilenameFilter))
									sFilenameFilter = sFilenameFilter + " OR ";
								sFilenameFilter = sFilenameFilter + "(" + _SetForm + "[OrigName] Like '%" + sMaskItem + "%')";
							}
						}
					}

					// The parentheses keep the OR-joined name matches together when they are later
					// ANDed with the other conditions.
					if (!string.IsNullOrEmpty(sFilenameFilter)) {
						sFilenameFilter = "(" + sFilenameFilter + ")";
					}

					// sWhere always starts with a WHERE clause. That is why every later condition,
					// including the batch select, is joined with AND.
					sWhere = " WHERE ([Status] = 2)";

					if (!string.IsNullOrEmpty(sSetWhere)) {
						sWhere = sWhere + " AND " + sSetWhere;
					}

					if (!string.IsNullOrEmpty(sInSpec)) {
						sWhere = sWhere + " AND (" + sInSpecWhere + ")";
					}

					if (!string.IsNullOrEmpty(sFilenameFilter)) {
						sWhere = sWhere + " AND (" + sFilenameFilter + ")";
					}

					if (!string.IsNullOrEmpty(sDateFilter)) {
						sWhere = sWhere + " AND (" + sDateFilter + ")";
					}

					if (!string.IsNullOrEmpty(StatusCheck)) {
						sWhere = sWhere + " AND (" + StatusCheck + ")";
					}

					Manager.WriteLog("IsRestoreAll - " + Manager.IsRestoreAll);

					string sQ;
					// The filter details are logged only on the first batch, since later batches
					// reuse the same parameters.
					if (Manager.ENH_Current_Batch == 0) {
						Manager.WriteLog("Function - " + sFunction);
						//SetFilter
						Manager.WriteLog("ViewName - " + _SetForm);
						Manager.WriteLog("SetWhere - " + sSetWhere);
						Manager.WriteLog("sInSpec - " + sInSpec);
						Manager.WriteLog("InSpecWhere - " + sInSpecWhere);

						//DateAndTimeFilter
						Manager.WriteLog("AllDate - " + bAllDate);
						Manager.WriteLog("DateSearch - " + sDateSearch);
						Manager.WriteLog("DateFilter - " + sDateFilter);

						//OtherFilters
						Manager.WriteLog("BackupLocation - " + sBackupLocation);
						Manager.WriteLog("FilenameFilter - " + sFilenameFilter);
						Manager.WriteLog("StatusCheck - " + StatusCheck);
					}

					sQ = "";
					// On the first batch of a started restore-all, every FullCatalogLatest row
					// that matches sWhere is flagged with -1. The batch query below then pages
					// through these flagged rows.
					if (Manager.Start_RestoreAll && Manager.ENH_Current_Batch == 0) {
						try {
							int UpdateCnt = 0;

							sQ = "UPDATE [CATALOG] SET [RESTORE] = -1 WHERE [ID] IN " + " (SELECT [ID] FROM FullCatalogLatest " + sWhere + ")";

							Manager.WriteLog("QUERY(Upd) - " + sQ);

							if (objRestoreQuery.Connection.State != ConnectionState.Open) {
								objRestoreQuery.Connection.Open();
							}

							// On the OleDb command, a timeout of 0 means the update waits as long
							// as it takes.
							objRestoreQuery.CommandTimeout = 0;
							objRestoreQuery.CommandText = sQ;

							UpdateCnt = objRestoreQuery.ExecuteNonQuery();
							Manager.WriteLog("Updated : " + UpdateCnt + " record(s).");
						} catch (Exception ex) {
							Manager.WriteLog("Excp(Upd) - " + ex.Message);
						}

						try {
							Manager.WriteLog("Delay 1");
							System.Threading.Thread.Sleep(1000);

							// Unlike the SQL Server count in UpdateDB_For_RestoreAll, this count
							// includes only rows flagged -1 with Status 2. Its results overwrite
							// the Manager totals.
							sQ = "Select COUNT(*) As [Files], Sum(OrigSize) As [Bytes] FROM [Catalog] WHERE [Restore] = -1 AND [Status] = 2";

							DataTable dt = new DataTable();
							dt = get_Data(sQ);

							if (dt != null && dt.Rows.Count > 0) {
								long sCnt = 0;
								double sSize = 0;
								string sCountOrSize = "";

								sCountOrSize = Convert.ToString(dt.Rows[0]["Files"]);
								if (!string.IsNullOrEmpty(sCountOrSize)) {
									sCnt = Convert.ToInt64(sCountOrSize);
								}

								sCountOrSize = Convert.ToString(dt.Rows[0]["Bytes"]);
								if (!string.IsNullOrEmpty(sCountOrSize)) {
									sSize = Convert.ToInt64(sCountOrSize);
								}

								Manager.ENH_Total_Files_Count = sCnt;
								Manager.ENH_Total_Bytes_Count = Manager.FileSize(sSize);
								Manager.WriteLog("ENH_Total_Files_Count - " + Manager.ENH_Total_Files_Count);
								Manager.WriteLog("ENH_Total_Bytes_Count - " + Manager.ENH_Total_Bytes_Count);
							}
						} catch (Exception ex) {
							Manager.WriteLog("Excp(Cnt) - " + ex.Message);
						};
					}

					Application.DoEvents();

					// Takes up to ENH_Batch_Size flagged rows, smallest PrepSize first with ID as
					// the tie-break. For example, with a batch size of 500 and no filters this
					// gives "SELECT TOP 500 * FROM FullCatalog WHERE ([Status] = 2) AND ([Restore]
					// = -1) ORDER BY ...". A row keeps being selected on each call until its
					// Restore value changes.
					sSql = " SELECT TOP " + Manager.ENH_Batch_Size + " * FROM " + sViewName + sWhere + " AND ([Restore] = -1) ORDER BY [PrepSize], [ID] ";
					objRestoreQuery.CommandText = sSql;
					Manager.WriteLog("QUERY 8 - " + objRestoreQuery.CommandText);

					try {
						if (objRestoreQuery.Connection.State != ConnectionState.Open) {
							objRestoreQuery.Connection.Open();
						}

						objRestoreData = objRestoreQuery.ExecuteReader();
					} catch (Exception ex) {
						// A failed batch query returns null, so callers must check for null before
						// reading.
						objRestoreData = null;
						Manager.WriteLog("Excp(8) - " + ex.Message);
					}
				} catch (Exception ex) {
					Manager.WriteLog("Excp(RestoreQuery_OPTIMIZED_VIEWS) - " + ex.Message);
				}
			}
			Manager.WriteLog("xxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxxx");
			// The reader stays open on the shared oleDB connection. The command's other state,
			// such as the zero timeout, carries over because objRestoreQuery is reused for every
			// statement here.
			return objRestoreData;
		}
		#endregion
		#endregion
	}
}
