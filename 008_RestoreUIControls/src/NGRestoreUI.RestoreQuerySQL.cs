/*
 * Builds and runs the catalog query that feeds the restore list, returning an open SqlDataReader
 * over the matching FullCatalog rows. It first redefines the FullCatalog view, then either takes a
 * resume shortcut or drops and recreates the helper views and assembles mask, set, date and
 * backup-location filters as SQL text. During a restore-all's first batch it marks the matching
 * Catalog rows and records their count and total size on Manager. In batch mode it pages by ID,
 * taking the BatchSize value from the configuration INI file. Every database step logs its own
 * error and carries on, so a failed step leaves later steps to run against whatever views already
 * exist.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using RBExch2010;

namespace Restore.UIControls
{
	public partial class NGRestoreUI : UserControl
	{
		/// <summary>
		/// Returns a reader whose connection closes when the reader is closed, or null if opening
		/// it failed. A lngSetID of 0 means all sets. sMask is a semicolon-separated list of name
		/// fragments, and "-1" selects the resume query. Date filters apply only when bAllDate is
		/// false, with sDateSearch choosing "Before Date", "Between Dates" or "On Date".
		/// bLatestOnly and bAllSets are not read here.
		/// </summary>
		private SqlDataReader RestoreQuery_SQL(long lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom = default(DateTime), DateTime dtTo = default(DateTime), bool bAllSets = true, bool bAllDate = true, string sDateSearch = null, string sBackupLocation = null)
		{
			Manager.WriteLog("CALLING RestoreQuery_SQL(UI)...");
			string sql = null;
			string maskFilter = null;
			string setFilter = null;
			string restoreFilter = null;
			string viewName = null;
			SqlDataReader sqlDataReader = null;
			string dateFilter = null;
			string pattern = null;
			// Used only while building qryGetLatest: the first condition appended gets WHERE, and
			// the value switches to AND after that so later conditions chain.
			string delim = " WHERE";
			string latestSql = null;
			string maskItem = null;
			// Dates are written into the SQL as en-US strings, so the text does not depend on the
			// machine's current culture.
			CultureInfo cultureInfo = new CultureInfo("en-US");
			try
			{
				// Redefines FullCatalog on every call. OrigName takes the LongPaths256 folder and
				// file when the row's LPathID is positive and the extension and set match;
				// otherwise it falls back to the Catalog Filename.
				string viewSql = "ALTER VIEW FullCatalog AS SELECT Catalog.[ID], Catalog.DateStamp, Catalog.SetNameID, Catalog.Extension, Catalog.[File], Catalog.[Restore], Catalog.[Status], Catalog.Attributes, Catalog.[Filename], Catalog.StoreMethod, Catalog.StoreName, Catalog.LongPathID, Catalog.OrigSize, Catalog.PrepSize, Catalog.TrfResult, Catalog.PrepResult, Catalog.Patch, Catalog.FullPFolder, '' AS LongPath, CASE WHEN Catalog.LPathID > 0 AND Catalog.Extension = L.Extension AND Catalog.SetNameID = L.SetNameID THEN (L.SourceFolder + '\\' + L.SourceFile) ELSE Catalog.Filename END AS OrigName, Catalog.SubFolder, Catalog.EncryptMethod, Catalog.Plugin, Catalog.ModifiedDate, Catalog.PatchName, Catalog.DependentFolder, Catalog.BackupLocation, Catalog.LPathID, Catalog.[Delete], Catalog.[FileIndex], SetNames.[Name] AS SetName FROM SetNames INNER JOIN (LongPaths256 L RIGHT JOIN [Catalog] ON L.LPathID = Catalog.LPathID) ON SetNames.ID = Catalog.SetNameID ";
				Manager.WriteLog("Query - " + viewSql);
				using (SqlConnection connection = new SqlConnection(_ConnString))
				{
					SqlCommand command = new SqlCommand(viewSql, connection);
					connection.Open();
					command.ExecuteNonQuery();
					connection.Close();
					command = null;
				}
			}
			catch (Exception ex)
			{
				Manager.WriteLog("Error in QUERY 1 - " + ex.Message);
			}
			// A pending resume overrides any mask the caller passed, forcing the short path below
			// that skips all view rebuilding and filtering.
			if (Manager.ResumeRestore || !string.IsNullOrEmpty(Manager.ResumeMask))
			{
				sMask = "-1";
				Manager.WriteLog("ResumeRestore - " + Conversions.ToString(Manager.ResumeRestore));
			}
			if (sMask == "-1")
			{
				sql = "SELECT * FROM [FullCatalog]  WHERE [Restore]=1  AND [Status]=2";
				Manager.WriteLog("QUERY(RESUME) - " + sql);
				SqlConnection connection = null;
				try
				{
					connection = new SqlConnection(_ConnString);
					SqlCommand command = new SqlCommand(sql, connection);
					connection.Open();
					// CloseConnection hands the connection to the reader, so the caller must close
					// the reader to free it. This path does not close the connection on success.
					sqlDataReader = command.ExecuteReader(CommandBehavior.CloseConnection);
					return sqlDataReader;
				}
				catch (Exception ex)
				{
					connection?.Close();
					Manager.WriteLog("Error in QUERY 1 - " + ex.Message);
					return sqlDataReader;
				}
			}
			Manager.WriteLog("Value Assigned for SMASK :" + sMask);
			Manager.WriteLog("Outside Smask Section...........");
			try
			{
				// Dropped before FullCatalogBySet is dropped and recreated, because both views
				// read from the views rebuilt below. Drop failures are ignored.
				DeleteQuery("qryGetLatestBySet");
				DeleteQuery("qryGetLatest");
			}
			catch (Exception)
			{
			}
			try
			{
				viewName = "FullCatalogBySet";
				// FullCatalogBySet is dropped and recreated on each call. The later CREATE VIEW
				// statements depend on it existing.
				DeleteQuery(viewName);
				try
				{
					sql = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, FullCatalog.OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
					sql = sql + "FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID ";
					Manager.WriteLog("QUERY 2 - CREATE VIEW  FullCatalogBySet AS " + sql);
					using (SqlConnection connection = new SqlConnection(_ConnString))
					{
						SqlCommand command = new SqlCommand("CREATE VIEW  FullCatalogBySet AS " + sql, connection);
						connection.Open();
						command.ExecuteNonQuery();
						connection.Close();
						command = null;
					}
				}
				catch (Exception ex)
				{
					Manager.WriteLog("Error in QUERY 2 - " + ex.Message);
				}
				try
				{
					// One row per OrigName, holding the newest DateStamp and the highest ID in
					// that group.
					sql = "CREATE VIEW qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.[ID]) AS [ID] From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName";
					Manager.WriteLog("QUERY 3 - " + sql);
					using (SqlConnection connection = new SqlConnection(_ConnString))
					{
						SqlCommand command = new SqlCommand(sql, connection);
						connection.Open();
						command.ExecuteNonQuery();
						connection.Close();
						command = null;
					}
				}
				catch (Exception ex)
				{
					Manager.WriteLog("Error in QUERY 3 - " + ex.Message);
				}
				try
				{
					// Same grouping as qryGetLatestBySet but read straight from FullCatalog. It is
					// narrowed by the same date and backup-location choices that are applied to
					// the main query further down.
					latestSql = "CREATE VIEW qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";
					if (!bAllDate)
					{
						if (sDateSearch == "Before Date")
						{
							latestSql = latestSql + delim + " FullCatalog.DateStamp <= '" + dtFrom.ToString(cultureInfo) + "' ";
							delim = " AND";
						}
						else
						{
							if (dtFrom.ToString() != null)
							{
								latestSql = latestSql + delim + " FullCatalog.DateStamp >= '" + dtFrom.ToString(cultureInfo) + "' ";
								delim = " AND";
							}
							if (sDateSearch == "Between Dates")
							{
								if (dtTo.ToString() != null)
								{
									latestSql = latestSql + delim + " FullCatalog.DateStamp <= '" + dtTo.ToString(cultureInfo) + "' ";
								}
							}
							else if (sDateSearch == "On Date")
							{
								// "On Date" covers a one-day window. For example, a dtFrom of 5
								// March 00:00 gives DateStamp between 5 March 00:00 and 6 March
								// 00:00, both ends inclusive.
								dtTo = dtFrom.AddDays(1.0);
								latestSql = latestSql + delim + " FullCatalog.DateStamp <= '" + dtTo.ToString(cultureInfo) + "' ";
								delim = " AND";
							}
						}
					}
					if (sBackupLocation != null)
					{
						if (sBackupLocation == "Local")
						{
							// BackupLocation is read as a string of flags. Position 1 is checked
							// for Server, 2 for Local and 3 for Cloud, and a '1' at the chosen
							// position selects the row.
							latestSql = latestSql + delim + " Substring(FullCatalog.BackupLocation,2,1)='1' ";
						}
						else if (sBackupLocation == "Cloud")
						{
							latestSql = latestSql + delim + " Substring(FullCatalog.BackupLocation,3,1)='1' ";
						}
						else if (sBackupLocation == "Server")
						{
							latestSql = latestSql + delim + " Substring(FullCatalog.BackupLocation,1,1)='1' ";
						}
						delim = " AND";
					}
					latestSql += " GROUP BY FullCatalog.OrigName";
					Manager.WriteLog("QUERY 4 - " + latestSql);
					using SqlConnection connection = new SqlConnection(_ConnString);
					SqlCommand command = new SqlCommand(latestSql, connection);
					connection.Open();
					command.ExecuteNonQuery();
					connection.Close();
					command = null;
				}
				catch (Exception ex)
				{
					Manager.WriteLog("Error in QUERY 4 - " + ex.Message);
				}
				// From here on, every filter and the final SELECT refer to FullCatalog.
				// FullCatalogBySet is used only by the helper view.
				viewName = "FullCatalog";
				if (!bAllDate)
				{
					if (sDateSearch == "Before Date")
					{
						// dateFilter fragments each begin with AND, so they can be appended
						// directly after an existing WHERE clause.
						dateFilter = " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(cultureInfo) + "' ";
					}
					else
					{
						if (dtFrom.ToString() != null)
						{
							dateFilter = " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(cultureInfo) + "' ";
						}
						if (sDateSearch == "Between Dates")
						{
							if (dtTo.ToString() != null)
							{
								dateFilter = dateFilter + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(cultureInfo) + "' ";
							}
						}
						else if (sDateSearch == "On Date")
						{
							dtTo = dtFrom.AddDays(1.0);
							dateFilter = dateFilter + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(cultureInfo) + "' ";
						}
					}
				}
				if (sBackupLocation != null)
				{
					if (sBackupLocation == "Local")
					{
						dateFilter += " And Substring(FullCatalog.BackupLocation,2,1)='1' ";
					}
					else if (sBackupLocation == "Cloud")
					{
						dateFilter += " And Substring(FullCatalog.BackupLocation,3,1)='1' ";
					}
					else if (sBackupLocation == "Server")
					{
						dateFilter += " And Substring(FullCatalog.BackupLocation,1,1)='1' ";
					}
					delim = " AND";
				}
				// An ID of 0 leaves setFilter null, and the query branches below then skip the set
				// condition entirely.
				if (lngSetID != 0)
				{
					setFilter = "(" + viewName + ".SetNameID = " + Conversions.ToString(lngSetID) + ")";
				}
				else
				{
					setFilter = null;
				}
				// Each mask part has quotes doubled and any '*' removed, then becomes a substring
				// LIKE test; the tests are ORed together. For example, "*.pst;report" gives
				// ((FullCatalog.OrigName Like '%.pst%') OR (FullCatalog.OrigName Like
				// '%report%')). Empty, "*" and "*.*" parts add nothing.
				string[] masks = sMask.Split(';');
				foreach (string item in masks)
				{
					maskItem = item;
					maskItem = maskItem.Replace("'", "''");
					if (maskItem != "" && maskItem != "*.*" && maskItem != "*")
					{
						if (maskItem.IndexOf('*') >= 0)
						{
							pattern = maskItem.Replace("*", "");
							if (maskFilter != null)
							{
								maskFilter += " OR ";
							}
							maskFilter = maskFilter + "(" + viewName + ".OrigName Like '%" + pattern + "%')";
						}
						else
						{
							if (maskFilter != null)
							{
								maskFilter += " OR ";
							}
							maskFilter = maskFilter + "(" + viewName + ".OrigName Like '%" + maskItem + "%')";
						}
					}
				}
				if (maskFilter != null)
				{
					maskFilter = "(" + maskFilter + ")";
				}
				// Only rows already marked for restore are returned by the main query.
				restoreFilter = "(" + viewName + ".[Restore] = 1) ";
				// On the first batch of a new restore-all, every row that passes the other filters
				// is marked for restore, so later batches and the count below see the full selection.
				if (Manager.IsRestoreAll && !Manager.IsResumeRestoreAll && Manager.SelectedBatch.Replace("Batch ", "") == "1")
				{
					string updateSql = "";
					// With no set chosen, a wildcard mask matches every row that has an ID.
					// Otherwise the set, mask and date conditions are ANDed inside the subquery.
					if (lngSetID == 0)
					{
						updateSql = "Update [Catalog] Set [Restore] = -1 Where [ID] In (SELECT ";
						updateSql = updateSql + viewName + ".[ID] from " + viewName;
						if (sMask == "" || sMask == "*.*" || sMask == "*")
						{
							updateSql = updateSql + " WHERE (" + viewName + ".[ID] Is Not Null)";
						}
						else
						{
							updateSql = updateSql + " WHERE (" + maskFilter + ")";
						}
						if (dateFilter != null)
						{
							updateSql += dateFilter;
						}
						updateSql += ")";
					}
					else
					{
						updateSql = "Update [Catalog] Set [Restore] = -1 Where [ID] In (SELECT ";
						updateSql = updateSql + viewName + ".[ID] from " + viewName + " WHERE (";
						if (setFilter != null)
						{
							updateSql += setFilter;
						}
						if (maskFilter != null)
						{
							updateSql = updateSql + " AND " + maskFilter;
						}
						updateSql = updateSql + " AND (" + viewName + ".[ID] Is Not Null)";
						if (dateFilter != null)
						{
							updateSql += dateFilter;
						}
						updateSql += "))";
					}
					if (!string.IsNullOrEmpty(updateSql))
					{
						try
						{
							using SqlConnection connection = new SqlConnection(_ConnString);
							SqlCommand command = new SqlCommand(updateSql, connection);
							connection.Open();
							// A timeout of 0 removes the time limit, so a large catalog update is
							// never cut off by the command timeout.
							command.CommandTimeout = 0;
							command.ExecuteNonQuery();
							connection.Close();
							command = null;
						}
						catch (Exception ex)
						{
							Manager.WriteLog("Error - " + ex.Message);
						}
					}
					Manager.WriteLog("sNewSQL - " + updateSql);
				}
				// Unlike the update above, this count also runs when resuming a restore-all on
				// batch 1. The two-second pause comes before the count is read.
				if (Manager.IsRestoreAll && Manager.SelectedBatch.Replace("Batch ", "") == "1")
				{
					string countSql = "";
					Manager.WriteLog("Delay 2");
					Thread.Sleep(2000);
					try
					{
						countSql = "Select count(*) As CNT, Sum(OrigSize) As [OrigSize] from [Catalog] Where [Restore] = 1";
						DataTable countTable = new DataTable();
						countTable = get_Data(countSql);
						if (countTable != null && countTable.Rows.Count > 0)
						{
							// Sum returns NULL when no rows match, which makes the conversion
							// throw. The empty catch then leaves both totals as they were.
							Manager.raBytesSelected = Convert.ToInt64(countTable.Rows[0]["OrigSize"].ToString());
							Manager.raFilesSelected = Convert.ToInt64(countTable.Rows[0]["CNT"].ToString());
							Manager.WriteLog("Manager.raFilesSelected : " + Manager.raFilesSelected.ToString());
							Manager.WriteLog("Manager.raBytesSelected : " + Manager.raBytesSelected.ToString());
						}
					}
					catch (Exception)
					{
					}
				}
				if (lngSetID == 0)
				{
					sql = "SELECT ";
					// In batch mode, TOP limits each result to BatchSize rows. It is added only
					// when the INI value parses as a whole number.
					if (Manager.IsBatch)
					{
						IniFile iniFile = new IniFile(Manager.iniConfigDBpath);
						string batchSize = "";
						batchSize = iniFile.IniReadValue("Login", "BatchSize");
						if (!string.IsNullOrEmpty(batchSize) && long.TryParse(batchSize, out _))
						{
							sql = sql + "TOP " + batchSize + " ";
						}
					}
					sql = sql + viewName + ".* from " + viewName;
					// A wildcard or empty mask drops the mask condition, leaving only the restore
					// flag and any date or location fragment.
					if (sMask == "" || sMask == "*.*" || sMask == "*")
					{
						sql = sql + " WHERE " + restoreFilter;
					}
					else
					{
						sql = sql + " WHERE (" + maskFilter + " AND " + restoreFilter + ")";
					}
					if (dateFilter != null)
					{
						sql += dateFilter;
					}
				}
				else
				{
					sql = "SELECT ";
					if (Manager.IsBatch)
					{
						IniFile iniFile = new IniFile(Manager.iniConfigDBpath);
						string batchSize = "";
						batchSize = iniFile.IniReadValue("Login", "BatchSize");
						if (!string.IsNullOrEmpty(batchSize) && long.TryParse(batchSize, out _))
						{
							sql = sql + "TOP " + batchSize + " ";
						}
					}
					sql = sql + viewName + ".* from " + viewName + " WHERE (";
					if (setFilter != null)
					{
						sql += setFilter;
					}
					if (maskFilter != null)
					{
						sql = sql + " AND " + maskFilter;
					}
					sql = sql + " AND " + restoreFilter;
					if (dateFilter != null)
					{
						sql += dateFilter;
					}
					sql += ") ";
				}
				// Batches are walked from the highest ID downward. Batch 1 starts at the top, and
				// later batches start below the last ID that earlier batches covered.
				if (Manager.IsBatch)
				{
					if (!string.IsNullOrEmpty(Manager.SelectedBatch))
					{
						IniFile iniFile = new IniFile(Manager.iniConfigDBpath);
						string batchSize = "";
						batchSize = iniFile.IniReadValue("Login", "BatchSize");
						double lastId = 0.0;
						if (Manager.SelectedBatch.Replace("Batch ", "") == "1")
						{
							lastId = 0.0;
						}
						else
						{
							// The same query without TOP, in descending ID order, is used to find
							// where the requested batch starts.
							string batchSql = sql;
							batchSql = batchSql.Replace("TOP " + batchSize, "");
							batchSql = batchSql + " ORDER BY " + viewName + ".ID DESC";
							DataTable batchTable = new DataTable();
							batchTable = get_Data(batchSql);
							if (batchTable != null && batchTable.Rows.Count > 0)
							{
								double counter = 0.0;
								for (int i = 0; i < batchTable.Rows.Count; i++)
								{
									counter += 1.0;
									lastId = Convert.ToInt64(batchTable.Rows[i]["ID"].ToString());
									// With BatchSize 500 and "Batch 3", the loop stops on the
									// 1000th row, and lastId holds that row's ID. If fewer rows
									// exist, lastId ends as the ID of the last row read.
									if (counter == Convert.ToInt64(batchSize) * (Convert.ToInt64(Manager.SelectedBatch.Replace("Batch ", "")) - 1L))
									{
										counter = 0.0;
										break;
									}
								}
							}
							batchTable = null;
						}
						if (Manager.IsRestoreAll)
						{
							sql = sql + " AND " + viewName + ".[Restore] = 1";
						}
						// Restricting to IDs below lastId, together with TOP and the descending
						// order, yields the next BatchSize rows.
						if (lastId > 0.0 && !string.IsNullOrEmpty(batchSize))
						{
							sql = "" + sql + " AND (" + viewName + ".ID < " + lastId.ToString() + ")";
						}
						sql = sql + " ORDER BY " + viewName + ".ID DESC";
					}
				}
				else
				{
					// Outside batch mode, a restore-all is read in descending ID order; otherwise
					// rows are sorted by OrigName.
					if (Manager.IsRestoreAll)
					{
						sql = sql + " AND " + viewName + ".[Restore] = 1";
					}
					if (Manager.IsRestoreAll)
					{
						sql = sql + " ORDER BY " + viewName + ".ID DESC";
					}
					else
					{
						sql = sql + " ORDER BY " + viewName + ".OrigName ";
					}
				}
				try
				{
					Manager.WriteLog("QUERY 8 - " + sql);
					Manager.WriteLog("RQS : RestoreAll - " + Conversions.ToString(Manager.RestoreAll) + "; PlugIn - " + sPlugInCheck);
					// This connection is not disposed here, because CloseConnection makes the
					// returned reader responsible for closing it.
					SqlConnection connection = new SqlConnection(_ConnString);
					SqlCommand command = new SqlCommand(sql, connection);
					command.CommandTimeout = 0;
					connection.Open();
					sqlDataReader = command.ExecuteReader(CommandBehavior.CloseConnection);
				}
				catch (Exception ex)
				{
					Manager.WriteLog("Error in QUERY 8 - " + ex.Message);
				}
			}
			catch (Exception ex)
			{
				Manager.WriteLog("Error in RestoreQuery_SQL() - " + ex.Message);
			}
			// Null if any step before or during ExecuteReader threw. Callers must check for null
			// before reading.
			return sqlDataReader;
		}
	}
}
