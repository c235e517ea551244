/*
 * Builds and runs the catalog query behind the restore list, and returns an open SqlDataReader
 * over FullCatalog rows flagged for restore, or null when that query throws. A mask of "-1" goes
 * straight to a plain query of all flagged rows. Any other mask first calls DeleteQuery for three
 * view names and recreates those views, one of them filtered by the same date and location inputs.
 * It then assembles a SELECT whose WHERE clause combines set, filename-mask, restore-flag, date
 * and backup-location conditions. Each statement has its own try block, so a failure is logged and
 * the later steps still run.
 */
using System;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows.Forms;
using System.Globalization;
using System.Data.SqlClient;
using System.Data;
using Restore;

namespace Restore.UIControls
{
	public partial class RestoreUIControl : System.Windows.Forms.UserControl
	{
		#region DATABASE ACCESS EVENTS
		/// <summary>
		/// The caller owns the returned reader and must close it; the result is null if the final
		/// query fails or if anything before it throws.
		/// </summary>
		private SqlDataReader RestoreQuery_SQL(long lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom, DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch, string sBackupLocation)
		{
			Manager.WriteLog("CALLING RestoreQuery_SQL(UI)...");
			string sSQL = null;
			string sSetFilter = null;
			string sQuery = null;
			string sMaskNdFilter = null;
			string sFilterOnly = null;
			string sRestoreFilter = null;
			string sInsQryName = null;
			SqlDataReader rsRestoreQuery = null;
			string sFromDateFilter = null;
			string sFilterDef = null;
			string sWhereClause = " WHERE";
			string sTmpMask = null;
			string sTmpSearch = null;
			System.Globalization.CultureInfo objCultureInfo = new System.Globalization.CultureInfo("en-US");  // Time format is HH:MM AM/PM
			// "-1" acts as a sentinel mask that skips all view building and filtering.
			if (sMask == "-1")
			{
				// *** most recent version of files to be restored - 1st query only ***
				sQuery = "SELECT * FROM FullCatalog WHERE [Restore] = 1";
				Manager.WriteLog("QUERY 1 - " + sQuery);
				try
				{
					SqlConnection myConnection = new SqlConnection(_ConnString);
					SqlCommand myCommand = new SqlCommand(sQuery, myConnection);
					myConnection.Open();
					// CloseConnection ties the connection's lifetime to the reader, so closing the
					// reader releases the connection opened just above.
					SqlDataReader myReader = myCommand.ExecuteReader(CommandBehavior.CloseConnection);
					
					rsRestoreQuery = myReader;
				}
				catch (Exception ex)
				{
					Manager.WriteLog("Error in QUERY 1 - " + ex.Message);
				}
			}
			else
			{
				//catalog qries begin
				try
				{
					// remove saved temp queries for this session
					DeleteQuery("qryGetLatestBySet");
					DeleteQuery("qryGetLatest");
				}
				catch (Exception)
				{
				}
				// DeleteQuery must run before each CREATE VIEW, because SQL Server rejects CREATE
				// VIEW when a view of that name already exists and the error would only be logged.
				try
				{
					sInsQryName = "FullCatalogBySet";
					// remove saved temp queries for this session
					DeleteQuery(sInsQryName);
					// FullCatalogBySet is created first because qryGetLatestBySet below selects
					// from it; if this step fails, the next CREATE VIEW fails as well.
					try
					{
						sSQL = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, FullCatalog.FullPFolder, FullCatalog.OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
						sSQL = sSQL + "FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID ";
						Manager.WriteLog("QUERY 2 - CREATE VIEW  FullCatalogBySet AS " + sSQL);
						using (SqlConnection myConnection = new SqlConnection(_ConnString))
						{
							SqlCommand myCommand = new SqlCommand("CREATE VIEW  FullCatalogBySet AS " + sSQL, myConnection);
							myConnection.Open();
							myCommand.ExecuteNonQuery();
							myConnection.Close();  // *** simulate rsInsQry.Close
							myCommand = null;
						}
					}
					catch (Exception ex)
					{
						Manager.WriteLog("Error in QUERY 2 - " + ex.Message);
					}
					
					try
					{
						// Grouping by OrigName gives one row per file name, with the newest
						// DateStamp and the highest ID taken independently, so the two maxima can
						// come from different rows.
						sSQL = "CREATE VIEW qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, Max(FullCatalogBySet.[ID]) AS [ID] From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName";
						Manager.WriteLog("QUERY 3 - " + sSQL);
						using (SqlConnection myConnection = new SqlConnection(_ConnString))
						{
							SqlCommand myCommand = new SqlCommand(sSQL, myConnection);
							myConnection.Open();
							myCommand.ExecuteNonQuery();
							myConnection.Close();  // *** simulate rsInsQry.Close
							myCommand = null;
						}
					}
					catch (Exception ex)
					{
						Manager.WriteLog("Error in QUERY 3 - " + ex.Message);
					}
					//2013.10.29 - GetLatest - redefine - date filter
					try
					{
						// sWhereClause starts as " WHERE" and is switched to " AND" once a
						// condition is appended, so whichever filter comes first opens the clause
						// and the rest chain onto it.
						sSQL = "CREATE VIEW qryGetLatest AS " 
						 + "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, Max(FullCatalog.ID) AS ID "
						 + "FROM FullCatalog ";
						
						if (!(bAllDate))
						{
							if (sDateSearch == "Before Date")
							{
								// Dates are written in en-US form, month/day/year with an AM/PM
								// time, and quoted so SQL Server converts the text to a date for
								// the comparison.
								sSQL = sSQL + sWhereClause + " FullCatalog.DateStamp <= '" + dtFrom.ToString(objCultureInfo) + "' ";
								sWhereClause = " AND";
							}
							else
							{
								if(dtFrom.ToString() != null)
								{
									sSQL = sSQL + sWhereClause + " FullCatalog.DateStamp >= '" + dtFrom.ToString(objCultureInfo) + "' ";
									sWhereClause = " AND";
								}
								
								if (sDateSearch == "Between Dates")
								{
									if(dtTo.ToString() != null)
									{
										sSQL = sSQL + sWhereClause + " FullCatalog.DateStamp <= '" + dtTo.ToString(objCultureInfo) + "' ";
									}
								}
								else if (sDateSearch == "On Date")
								{
									// "On Date" sets the upper bound to dtFrom plus one day, so
									// the window runs from dtFrom to exactly 24 hours later,
									// inclusive at both ends.
									dtTo = dtFrom.AddDays(1);
									sSQL = sSQL + sWhereClause + " FullCatalog.DateStamp <= '" + dtTo.ToString(objCultureInfo) + "' ";
									sWhereClause = " AND";
								}
							}
						}
						// BackupLocation is matched as a string of '1' flags by position: the
						// first character for Server, the second for Local and the third for
						// Cloud. For example, Cloud tests Substring(BackupLocation,3,1)='1'.
						if (sBackupLocation != null)
						{
							if (sBackupLocation == "Local")
							{
								sSQL = sSQL + sWhereClause + " Substring(FullCatalog.BackupLocation,2,1)='1' ";
							}
							else if (sBackupLocation == "Cloud")
							{
								sSQL = sSQL + sWhereClause + " Substring(FullCatalog.BackupLocation,3,1)='1' ";
							}
							else if (sBackupLocation == "Server")
							{
								sSQL = sSQL + sWhereClause + " Substring(FullCatalog.BackupLocation,1,1)='1' ";
							}
							sWhereClause = " AND";
						}
						sSQL += " GROUP BY FullCatalog.OrigName" ;
						
						Manager.WriteLog("QUERY 4 - " + sSQL);
						using (SqlConnection myConnection = new SqlConnection(_ConnString))
						{
							SqlCommand myCommand = new SqlCommand(sSQL, myConnection);
							myConnection.Open();
							myCommand.ExecuteNonQuery();
							myConnection.Close();  // *** simulate rsInsQry.Close
							myCommand = null;
						}
					}
					catch (Exception ex)
					{
						Manager.WriteLog("Error in QUERY 4 - " + ex.Message);
					}
					
					//Note: the problem with this is that an Include with multiple extensions results on a condition like
					//*.txt OR *.asp. Therefore it needs an AND with  FullCatalogBySet.Extension LIKE ".txt"
					sFilterDef = "FullCatalog";
					// Rebuilds the same date and location conditions for the final query, but
					// every fragment begins with " AND", because it is appended after the restore
					// filter rather than opening a WHERE.
					if (!bAllDate)
					{
						if (sDateSearch == "Before Date")
						{
							sFromDateFilter = " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(objCultureInfo) + "' ";
						}
						else
						{
							if(dtFrom.ToString() != null)
							{
								sFromDateFilter = " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(objCultureInfo) + "' ";
							}
							if (sDateSearch == "Between Dates")
							{
								if(dtTo.ToString() != null)
								{
									sFromDateFilter = sFromDateFilter + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(objCultureInfo) + "' ";
								}
							}
							else if (sDateSearch == "On Date")
							{
								dtTo = dtFrom.AddDays(1);
								sFromDateFilter = sFromDateFilter + " AND FullCatalog.DateStamp <= '" + dtTo.ToString(objCultureInfo) + "' ";
							}
						}
					}
					// Location conditions are appended to the same string as the date conditions,
					// so both reach the final query through sFromDateFilter.
					if (sBackupLocation != null)
					{
						if (sBackupLocation == "Local")
						{
							sFromDateFilter = sFromDateFilter + " And Substring(FullCatalog.BackupLocation,2,1)='1' ";
						}
						else if (sBackupLocation == "Cloud")
						{
							sFromDateFilter = sFromDateFilter + " And Substring(FullCatalog.BackupLocation,3,1)='1' ";
						}
						else if (sBackupLocation == "Server")
						{
							sFromDateFilter = sFromDateFilter + " And Substring(FullCatalog.BackupLocation,1,1)='1' ";
						}
						sWhereClause = " AND";
					}
					
					// A set ID of 0 means no set was chosen, and it also selects the no-set query
					// form further down.
					if (lngSetID != 0)
					{
						sSetFilter = "(" + sFilterDef + ".SetNameID = " + lngSetID + ")"; //Set was entered
					}
					else
					{
						sSetFilter = null;
					}
					
					if (sFilterOnly != null)
					{
						//Extension was entered
						sFilterOnly = "(" + sFilterDef + ".Extension " + sFilterOnly + ")";
					}
					
					//Get FileName from Mask Entered by User.
					string mask = sMask; // Mask Entered by User
					// Each semicolon-separated term becomes its own LIKE condition and the
					// conditions are ORed together. For example, "*.txt;report" yields
					// ((FullCatalog.OrigName Like '%.txt%') OR (FullCatalog.OrigName Like
					// '%report%')).
					foreach (string item in mask.Split(';')) // Split Filenames Separated by Semi-Colon (;)
					{
						// Escape apostrophes in filenames.
						sTmpMask = item;
						// Doubling apostrophes keeps a name such as O'Brien.doc from ending the
						// SQL string literal early.
						sTmpMask = sTmpMask.Replace("'", "''");
						
						// Empty, "*.*" and "*" terms match everything, so they add no condition.
						if (sTmpMask != "" & sTmpMask != "*.*" & sTmpMask != "*")
						{
							if (sTmpMask.IndexOf('*') >= 0)
							{
								// Asterisks are stripped and the term is wrapped in % on both
								// sides, so the match is a substring match anywhere in OrigName,
								// not an anchored wildcard.
								sTmpSearch = sTmpMask.Replace(@"*", "");
								if (sMaskNdFilter != null)
								{
									sMaskNdFilter += " OR ";
								}
								sMaskNdFilter = sMaskNdFilter + "(" + sFilterDef + ".OrigName Like '%" + sTmpSearch + "%')";
							}
							else
							{
								if (sMaskNdFilter != null)
								{
									sMaskNdFilter += " OR ";
								}
								sMaskNdFilter = sMaskNdFilter + "(" + sFilterDef + ".OrigName Like '%" + sTmpMask + "%')";
							}
						}
					}
					if (sMaskNdFilter != null)
					{
						sMaskNdFilter = "(" + sMaskNdFilter + ")"; // Single Wildcard Search OR Multiple Wildcard Searches that are OR'd Together
					}
					
					// The [Restore] = 1 condition goes into both query forms, so only rows flagged
					// for restore are returned.
					sRestoreFilter = "(" + sFilterDef + ".[Restore] = 1) ";
					if (lngSetID == 0)
					{
						//Set was not entered
						sSQL = "SELECT " + sFilterDef + ".* from " + sFilterDef;
						// This tests the whole mask string, not the individual terms, so a mask
						// made only of match-all terms separated by semicolons takes the other
						// branch.
						if (sMask == "" || sMask == "*.*" || sMask == "*")
						{
							sSQL = sSQL + " WHERE " + sRestoreFilter;
						}
						else // Explicit Mask/File Restrictions Entered by the User
						{
							sSQL = sSQL + " WHERE (" + sMaskNdFilter + " AND " + sRestoreFilter + ")";
						}
						// sFromDateFilter is null when every date is accepted and no location was
						// given, and in that case nothing is appended.
						if (sFromDateFilter != null)
						{
							sSQL += sFromDateFilter;
						}
					}
					else
					{
						// Set was entered
						sSQL = "SELECT " + sFilterDef + ".* from " + sFilterDef + " WHERE (";
						// With a set chosen the clause is wrapped in parentheses. For set 5 and
						// mask "*.doc" the result is WHERE ((FullCatalog.SetNameID = 5) AND
						// ((FullCatalog.OrigName Like '%.doc%')) AND (FullCatalog.[Restore] = 1)
						// ).
						if (sSetFilter != null)
						{
							sSQL += sSetFilter;	// Set ID
						}
						if (sFilterOnly != null)
						{
							sSQL = sSQL + " AND " + sFilterOnly; // Extension 
						}
						if (sMaskNdFilter != null)
						{
							sSQL = sSQL + " AND " + sMaskNdFilter; // File 
						}
						sSQL = sSQL + " AND " + sRestoreFilter; // Restore = 1
						if (sFromDateFilter != null)
						{
							sSQL += sFromDateFilter;
						}
						sSQL += ") ";
					}
					try
					{
						// The final query reads FullCatalog directly, not the views created above.
						Manager.WriteLog("QUERY 8 - " + sSQL);
						//2013.08.28 - Implementing DataReader instead of ADODB recordset wherever applicable for better optimization.
						SqlConnection myConnection = new SqlConnection(_ConnString);
						SqlCommand myCommand = new SqlCommand(sSQL, myConnection);
						myConnection.Open();
						// The connection stays open while the reader is in use, because the reader
						// streams rows from it.
						rsRestoreQuery = myCommand.ExecuteReader();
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
			}
			// This is the only exit, so a failure in either branch ends here with rsRestoreQuery
			// still null.
			return rsRestoreQuery;
		}
		#endregion
	}
}
