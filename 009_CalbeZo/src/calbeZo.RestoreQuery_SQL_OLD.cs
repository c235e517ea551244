/*
 * Builds and runs the catalog query that lists files for a restore, returning an open
 * SqlDataReader over the chosen rows. A mask of "-1" just reads the rows flagged Restore=-1. Any
 * other mask first recreates a chain of SQL Server views: FullCatalogBySet, qryGetLatestBySet and
 * qryGetLatest, then FullCatalogLatest or a set-filtered FullCatalogBySet plus
 * FullCatalogLatestBySet. A final SELECT then reads one source, either one of those views or
 * FullCatalog, adding set, mask, status, date and backup-location conditions. The order matters
 * because qryGetLatestBySet reads FullCatalogBySet and FullCatalogLatest joins qryGetLatest. Each
 * step logs through Manager.WriteLog and catches its own errors, so a failed step is skipped and
 * the method can return null.
 */
using Restore.UIControls;



namespace CalbeZo
{
	public partial class calbeZo : System.Windows.Forms.Form
	{

		#region RestoreQuery_SQL()
		/// <summary>
		/// lngSetID of 0 means all sets; bLatestOnly picks the newest row per file name; sMask
		/// holds ';'-separated name patterns; bAllDate turns off date filtering; sDateSearch
		/// selects how dtFrom and dtTo are used; sBackupLocation is "Local", "Cloud", "Server" or
		/// null.
		/// </summary>
		private System.Data.SqlClient.SqlDataReader RestoreQuery_SQL_OLD(long lngSetID, bool bLatestOnly, string sMask,
			System.DateTime dtFrom, System.DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch, string sBackupLocation)
		{
			  
		  
			Manager.WriteLog("CALLING RestoreQuery_SQL()...");

			int i;
			string sSQL = null;
			string sWhere = null;
			string sSetIDWhere = null;
			string sExtWhere = null;
			string sFilenameWhere = null;
			string sqlView = null;
			System.Data.SqlClient.SqlDataReader dataReader = null;
			string sSQLDate = null;
			// Begins as " WHERE" and becomes " AND" once a condition has been added, so each
			// clause after the first is joined with AND instead of opening a second WHERE.
			string tWhere = " WHERE";
			string tmpMask = null;
			string sMaskThis = null;
			// Date literals are formatted with the en-US culture, so month comes before day
			// whatever the machine's own culture is.
			System.Globalization.CultureInfo usa = new System.Globalization.CultureInfo("en-US");

			// The special mask "-1" skips every view and filter and returns only the rows already
			// marked for restore.
			if(sMask=="-1")
			{
				sSQL="SELECT * FROM FullCatalog"+ " WHERE Restore=-1";
				Manager.WriteLog("QUERY 1 - " + sSQL);
				try 
				{
					System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(_ConnString);
					System.Data.SqlClient.SqlCommand cmd = new System.Data.SqlClient.SqlCommand (sSQL, conn);
					conn.Open();
					// CloseConnection ties the connection's lifetime to the reader, so closing the
					// reader closes the connection.
					dataReader = cmd.ExecuteReader (System.Data.CommandBehavior.CloseConnection);
				}
				catch(System.Exception ex) {Manager.WriteLog("Error - " + ex.Message);}
			}
			else
			{
				try 
				{
					// These two views are dropped before FullCatalogBySet is rebuilt; a failure is
					// ignored so the rebuild still goes ahead.
					DeleteQuery("qryGetLatestBySet");
					DeleteQuery("qryGetLatest");

				} 
				catch (System.Exception ex)
				{
				}
				// Show Latest Only Version of Each File
				try
				{
					// sqlView names the view or table that the final SELECT reads and prefixes its
					// column names; later branches overwrite it.
					sqlView = "FullCatalogBySet";

					// CREATE VIEW fails if the name is already taken, so each view name is passed
					// to DeleteQuery before it is created.
					DeleteQuery(sqlView);
					// Create View with all
					#region FullCatalogBySet
					try 
					{
						sSQL = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], " ;
						sSQL += "FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LPathID, ";
						sSQL += "FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, ";
						sSQL += "FullCatalog.FullPFolder, FullCatalog.OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, ";
						sSQL += "FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
						sSQL += "FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID ";

						sSQL = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, " ;
						sSQL += "FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, ";
						// The RIGHT JOIN keeps every FullCatalog row, and when no LongPaths row
						// matches, OrigName falls back to Filename.
						sSQL += "FullCatalog.FullPFolder, LongPaths.LongPath, IsNull(LongPaths.[LongPath], FullCatalog.[Filename]) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, ";
						sSQL += "FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation, FullCatalog.LPathID ";
						sSQL += " FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [FullCatalog] ON LongPaths.PathID = FullCatalog.LongPathID) ON SetNames.ID = FullCatalog.SetNameID";
					
						Manager.WriteLog("QUERY 2 - CREATE VIEW  FullCatalogBySet AS " + sSQL);
						using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(_ConnString)) 
						{
							System.Data.SqlClient.SqlCommand cmd = new System.Data.SqlClient.SqlCommand ("CREATE VIEW  FullCatalogBySet AS " + sSQL, conn);
							conn.Open ();
							cmd.ExecuteNonQuery ();
							conn.Close ();
							cmd = null;
						}
					}
					catch(System.Exception ex) 
					{
						Manager.WriteLog("Error in QUERY 2 - " + ex.Message);
					}
					#endregion


					// qryGetLatestBySet
					#region qryGetLatestBySet
					try 
					{
						// Groups by OrigName, taking the largest DateStamp and the largest ID for
						// each name as two separate aggregates.
						sSQL = "CREATE VIEW qryGetLatestBySet AS SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) " +
							"AS DateStamp, Max(FullCatalogBySet.[ID]) AS [ID] From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName";
					
						Manager.WriteLog("QUERY 3 - " + sSQL);
						using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(_ConnString)) 
						{
							System.Data.SqlClient.SqlCommand cmd = new System.Data.SqlClient.SqlCommand (sSQL, conn);
							conn.Open ();
							cmd.ExecuteNonQuery ();
							conn.Close ();
							cmd = null;
						}
					}
					catch(System.Exception ex) 
					{
						Manager.WriteLog("Error in QUERY 3 - " + ex.Message);
					}
					#endregion

					//	qryGetLatest
					#region qryGetLatest
					try 
					{
						// qryGetLatest reads FullCatalog directly. Its filters run before the
						// GROUP BY, so "latest" means latest within the chosen dates and location.
						// FullCatalogLatest later joins on its ID, which is the highest ID for
						// each name.
						sSQL = "CREATE VIEW qryGetLatest AS SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) " +
							"AS DateStamp, Max(FullCatalog.ID) AS ID FROM FullCatalog ";

						if (bAllDate==false)
						{
							// "Before Date" uses dtFrom as an upper bound. Every other mode starts
							// with dtFrom as a lower bound. "Between Dates" then adds dtTo as the
							// upper bound, and "On Date" adds dtFrom plus one day.
							if (sDateSearch == "Before Date") 
							{
								sSQL += " " + tWhere + " FullCatalog.DateStamp <= '" + dtFrom.ToString(usa) + "' ";
								tWhere = " AND";
							} 
							else
							{
								if (dtFrom.ToString() != null) 
								{
									sSQL += " " + tWhere + " FullCatalog.DateStamp >= '" + dtFrom.ToString(usa) + "' ";
									tWhere = " AND";

								}
								if (sDateSearch == "Between Dates") 
								{
									if (dtTo.ToString() != null) 
									{
										sSQL += " " + tWhere + " FullCatalog.DateStamp <= '" + dtTo.ToString(usa) + "' ";
									}
								} 
								else if (sDateSearch=="On Date") 
								{
									// For a From value at midnight, the range runs from that
									// midnight to midnight of the next day, and both ends are
									// inclusive.
									dtTo = dtFrom.AddDays(1);
									sSQL += " " + tWhere + " FullCatalog.DateStamp <= '" + dtTo.ToString(usa) + "' ";
									tWhere = " AND";
								}
							}
						}


						// BackupLocation is read as a string of flags. Character 1 stands for
						// Server, 2 for Local and 3 for Cloud, and '1' marks the row as stored
						// there. SQL Substring counts from 1.
						if (sBackupLocation != null)
						{							
							if (sBackupLocation == "Local")
							{
								sSQL += tWhere + " Substring(FullCatalog.BackupLocation,2,1)='1' ";
							}
							else if (sBackupLocation == "Cloud")
							{
								sSQL += tWhere + " Substring(FullCatalog.BackupLocation,3,1)='1' ";
							}
							else if (sBackupLocation == "Server")
							{
								sSQL += tWhere + " Substring(FullCatalog.BackupLocation,1,1)='1' ";
							}
							// Set for any non-null location, even a value that added no clause.
							tWhere = " AND";
						}

						sSQL += " GROUP BY FullCatalog.OrigName";

						Manager.WriteLog("QUERY 4 - " + sSQL);
						using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(_ConnString)) 
						{
							System.Data.SqlClient.SqlCommand cmd = new System.Data.SqlClient.SqlCommand (sSQL, conn);
							conn.Open ();
							cmd.ExecuteNonQuery ();
							conn.Close ();
							cmd = null;
						}
					}
					catch(System.Exception ex) 
					{
						Manager.WriteLog("Error in QUERY 4 - " + ex.Message);
					}
					#endregion
					
					// Latest-only mode builds one more view and points sqlView at it.
					// FullCatalogLatest is used for all sets and FullCatalogLatestBySet for a
					// single set.
					if (bLatestOnly == true) 
					{
						Manager.WriteLog("Loading Most Recent files...");
						#region qryGetLatest
						// Show Only Latest Files

						if (lngSetID == 0)
						{
							Manager.WriteLog("Filter by SetID - " + lngSetID);
							#region qryGetLatestBySetHasFilter
							try 
							{

								sqlView = "FullCatalogLatest";
								DeleteQuery(sqlView);

								// Joins FullCatalog to qryGetLatest on ID and keeps only Status 2
								// rows. It groups by OrigName and Restore, with Min or Max
								// supplying each other column.
								sSQL = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
								sSQL += "Min(FullCatalog.ID) AS ID, Min(FullCatalog.SetNameID) AS SetNameID, Min(FullCatalog.Extension) AS Extension, ";
								sSQL += "Min(FullCatalog.[File]) AS [File], FullCatalog.[Restore] AS [Restore], Min(FullCatalog.OrigSize) AS OrigSize, Min(FullCatalog.Status) AS Status, ";
								sSQL += "Min(FullCatalog.PrepSize) AS PrepSize, Min(FullCatalog.Attributes) AS Attributes, Min(FullCatalog.Filename) AS Filename, ";
								sSQL += "Min(FullCatalog.StoreMethod) AS StoreMethod, Min(FullCatalog.StoreName) AS StoreName, ";
								sSQL += "Min(FullCatalog.LongPathID) AS LongPathID, Min(FullCatalog.SetName) AS SetName, Min(FullCatalog.SubFolder) AS SubFolder, Min(FullCatalog.FullPFolder) AS FullPFolder, ";
								sSQL += "Min(FullCatalog.Plugin) AS Plugin, Min(FullCatalog.PatchName) AS PatchName, Min(FullCatalog.DependentFolder) as DependentFolder, Min(FullCatalog.Patch) AS Patch, Min(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
								sSQL += "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";

								// The WHERE already holds the Status test, so every filter here
								// starts with AND.
								if (bAllDate==false)
								{
									if (sDateSearch == "Before Date") 
									{
										sSQL += "AND FullCatalog.DateStamp <= '" + dtFrom.ToString(usa) + "' ";
									} 
									else 
									{
										if (dtFrom.ToString() != null) 
										{
											sSQL += "AND FullCatalog.DateStamp >= '" + dtFrom.ToString(usa) + "' ";
										}
										if (sDateSearch == "Between Dates") 
										{
											if (dtTo.ToString() != null) 
											{
												sSQL += "AND FullCatalog.DateStamp <= '" + dtTo.ToString(usa) + "' ";
											}
										} 
										else if (sDateSearch=="On Date") 
										{
											dtTo = dtFrom.AddDays(1);
											sSQL += "AND FullCatalog.DateStamp <= '" + dtTo.ToString(usa) + "' ";

										}
									}
									if (sBackupLocation != null)
									{							
										if (sBackupLocation == "Local")
										{
											sSQL += "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
										}
										else if (sBackupLocation == "Cloud")
										{
											sSQL += "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
										}
										else if (sBackupLocation == "Server")
										{
											sSQL += "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
										}
									}
								} //end bAllDates
								else
								{
									// With all dates selected, only the backup-location filter is
									// appended.
									if (sBackupLocation != null)
									{							
										if (sBackupLocation == "Local")
										{
											sSQL += "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
										}
										else if (sBackupLocation == "Cloud")
										{
											sSQL += "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
										}
										else if (sBackupLocation == "Server")
										{
											sSQL += "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
										}
									}
								}

								sSQL += "GROUP BY FullCatalog.OrigName, FullCatalog.[Restore]";

								Manager.WriteLog("QUERY 5 - CREATE VIEW " + sqlView + " AS " + sSQL);

								using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(_ConnString)) 
								{
									System.Data.SqlClient.SqlCommand cmd = new System.Data.SqlClient.SqlCommand ("CREATE VIEW " + sqlView + " AS " + sSQL, conn);
									conn.Open ();
									cmd.ExecuteNonQuery ();
									conn.Close ();
									cmd = null;
								}
							}
							catch(System.Exception ex) 
							{
								Manager.WriteLog("Error in QUERY 5 - " + ex.Message);
							}
							#endregion

						}
						else
						{
							//Show By SetNameID
							#region FullCatalogBySet
							try 
							{
								sqlView = "FullCatalogBySet";

								DeleteQuery(sqlView);
								sSQL = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], FullCatalog.[Restore], FullCatalog.Status, " ;
								sSQL += "FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, FullCatalog.LongPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, ";
								sSQL += "FullCatalog.FullPFolder, LongPaths.LongPath, IsNull(LongPaths.[LongPath], FullCatalog.[Filename]) AS OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, ";
								sSQL += "FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder ";
								sSQL += "FROM SetNames INNER JOIN (LongPaths RIGHT JOIN [FullCatalog] ON LongPaths.PathID = FullCatalog.LongPathID) ON SetNames.ID = FullCatalog.SetNameID;";

								// Finds the trailing ';' so the statement can be cut there and a
								// WHERE clause appended after it.
								i = sSQL.IndexOf(';');
								if (i == 0) i = sSQL.Length;
										
								if (sExtWhere!=null )
								{
									sSQL = sSQL.Substring(0, i) + " WHERE FullCatalog.Extension " + sExtWhere;
								}else
								{
									// Limiting FullCatalogBySet to the chosen set here means
									// FullCatalogLatestBySet, built on it next, only sees that
									// set's rows.
									sSQL = sSQL.Substring(0, i) + " WHERE FullCatalog.SetNameID = " + lngSetID;
								}
								//Add wheres as needed
								if (bAllDate==false)
								{
									if (sDateSearch == "Before Date") 
									{
										sSQL += " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(usa) + "' ";
									} 
									else
									{
										if (dtFrom.ToString() != null) 
										{
											sSQL += " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(usa) + "' ";
										}
										if (sDateSearch == "Between Dates") 
										{
											if (dtTo.ToString() != null) 
											{
												sSQL += " AND FullCatalog.DateStamp <= '" + dtTo.ToString(usa) + "' ";
											}
										} 
										else if (sDateSearch=="On Date") 
										{
											dtTo = dtFrom.AddDays(1);
											sSQL += " AND FullCatalog.DateStamp <= '" + dtTo.ToString(usa) + "' ";
										}
									}
								}

								if (sBackupLocation != null)
								{
									// Access (MDB) uses Mid and SQL Server uses Substring for the
									// same character test. Other database types add no location
									// filter.
									if (intDBType == Manager.eDataBaseType.MDB)
									{
										if (sBackupLocation == "Local")
										{
											sSQL += "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
										}
										else if (sBackupLocation == "Cloud")
										{
											sSQL += "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
										}
										else if (sBackupLocation == "Server")
										{
											sSQL += "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
										}
									}
									else if (intDBType == Manager.eDataBaseType.MSSQL)
									{
										if (sBackupLocation == "Local")
										{
											sSQL += "AND Substring(FullCatalog.BackupLocation,2,1)='1' ";
										}
										else if (sBackupLocation == "Cloud")
										{
											sSQL += "AND Substring(FullCatalog.BackupLocation,3,1)='1' ";
										}
										else if (sBackupLocation == "Server")
										{
											sSQL += "AND Substring(FullCatalog.BackupLocation,1,1)='1' ";
										}
									}
								}


								Manager.WriteLog("QUERY 6 - CREATE VIEW " + sqlView + " AS " + sSQL);

								using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(_ConnString)) 
								{
									System.Data.SqlClient.SqlCommand cmd = new System.Data.SqlClient.SqlCommand ("CREATE VIEW " + sqlView + " AS " + sSQL, conn);
									conn.Open ();
									cmd.ExecuteNonQuery ();
									conn.Close ();
									cmd = null;
								}

							}
							catch(System.Exception ex) 
							{
								Manager.WriteLog("Error in QUERY 6 - " + ex.Message);
							}
							#endregion
	
														
							#region FullCatalogLatestBySet
							// Groups the set-filtered FullCatalogBySet rows by OrigName and
							// Restore, keeping only Status 2. It takes the largest DateStamp but
							// the smallest ID for each group.
							sqlView = "FullCatalogLatestBySet";

							sSQL = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, ";
							sSQL += "Min(FullCatalogBySet.ID) AS ID, Min(FullCatalogBySet.SetNameID) AS SetNameID, ";
							sSQL += "Min(FullCatalogBySet.Extension) AS Extension, Min(FullCatalogBySet.OrigSize) AS OrigSize, Min(FullCatalogBySet.[File]) AS [File], ";
							sSQL += "Min(FullCatalogBySet.PrepSize) AS PrepSize, FullCatalogBySet.[Restore] AS [Restore], Min(FullCatalogBySet.Status) AS Status, ";
							sSQL += "Min(FullCatalogBySet.Attributes) AS Attributes, Min(FullCatalogBySet.Filename) AS Filename, ";
							sSQL += "Min(FullCatalogBySet.StoreMethod) AS StoreMethod, Min(FullCatalogBySet.StoreName) AS StoreName, ";
							sSQL += "Min(FullCatalogBySet.LongPathID) AS LongPathID, Min(FullCatalogBySet.SetName) AS SetName, Min(FullCatalogBySet.FullPFolder) AS FullPFolder, ";
							sSQL += "Min(FullCatalogBySet.Plugin) AS Plugin, Min(FullCatalogBySet.PatchName) AS PatchName, Min(FullCatalogBySet.DependentFolder) as DependentFolder, Min(FullCatalogBySet.Patch) AS Patch, Min(FullCatalogBySet.SubFolder) AS SubFolder, Min(FullCatalogBySet.EncryptMethod) AS EncryptMethod ";
							sSQL += "From FullCatalogBySet WHERE FullCatalogBySet.Status = 2 ";
							sSQL += "GROUP BY FullCatalogBySet.OrigName, FullCatalogBySet.[Restore]";

							// This call is outside the inner try. An exception here goes to the
							// outer catch, so the final query never runs and null is returned.
							DeleteQuery(sqlView);

							try 
							{
								Manager.WriteLog("QUERY 7 - CREATE VIEW " + sqlView + " AS " + sSQL);
								using (System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(_ConnString)) 
								{
									System.Data.SqlClient.SqlCommand cmd = new System.Data.SqlClient.SqlCommand("CREATE VIEW " + sqlView + " AS " + sSQL, conn);
									conn.Open ();
									cmd.ExecuteNonQuery ();
									conn.Close ();
									cmd = null;
								}

							}
							catch(System.Exception ex) 
							{
								Manager.WriteLog("Error in QUERY 7 - " + ex.Message);
							}
							#endregion
						}


					} 
					#endregion
					else
					{
						// All-files mode reads FullCatalog itself. Its date and location
						// conditions are collected in sSQLDate and appended after the Status test
						// in the final WHERE.
						Manager.WriteLog("Loading All Files...");
						#region FullCatalog

						//FullCatalog -- Show All Records (bLatestOnly = False) 
						sqlView = "FullCatalog";
						//Get Set Where
						if (bAllDate==false)
						{
							if (sDateSearch == "Before Date") 
							{
								sSQLDate = " AND FullCatalog.DateStamp <= '" + dtFrom.ToString(usa) + "' ";
							} 
							else
							{
								if (dtFrom.ToString() != null) 
								{
									sSQLDate = " AND FullCatalog.DateStamp >= '" + dtFrom.ToString(usa) + "' ";
								}
								if (sDateSearch == "Between Dates") 
								{
									if (dtTo.ToString() != null) 
									{
										sSQLDate += " AND FullCatalog.DateStamp <= '" + dtTo.ToString(usa) + "' ";
									}
								} 
								else if (sDateSearch=="On Date") 
								{
									dtTo = dtFrom.AddDays(1);
									sSQLDate += " AND FullCatalog.DateStamp <= '" + dtTo.ToString(usa) + "' ";
								}
							}
						}

						// Applied whether or not dates are filtered; each clause begins with And
						// because it always follows the Status condition.
						if (sBackupLocation != null)
						{							
							if (sBackupLocation == "Local")
							{
								sSQLDate += " And Substring(FullCatalog.BackupLocation,2,1)='1' ";
							}
							else if (sBackupLocation == "Cloud")
							{
								sSQLDate += " And Substring(FullCatalog.BackupLocation,3,1)='1' ";
							}
							else if (sBackupLocation == "Server")
							{
								sSQLDate += " And Substring(FullCatalog.BackupLocation,1,1)='1' ";
							}
							tWhere = " AND";
						}
						#endregion
					}

					if (lngSetID != 0)
					{
						// Built with the current sqlView prefix, so it matches whichever source
						// the final SELECT reads.
						sSetIDWhere = "(" + sqlView + ".SetNameID = " + lngSetID + ")";
					} 
					else 
					{
						sSetIDWhere = null;
					}

					if (sExtWhere!=null)
					{
						sExtWhere = "(" + sqlView + ".Extension " + sExtWhere + ")";
					}

					//For User Masks
					// Several masks can be given, separated by ';'. Any one of them matching is
					// enough, because they are joined with OR.
					string[] sMasks = sMask.Split(';');
					foreach (string sMaskX in sMasks) 
					{
						tmpMask = sMaskX;
						// Doubling a single quote keeps it as a literal character inside the '...'
						// string. For example, O'Brien becomes O''Brien.
						tmpMask = tmpMask.Replace("'", "''");

						// Empty, "*.*" and "*" entries mean "any name" and add no condition.
						if (tmpMask != "" && tmpMask != "*.*" && tmpMask != "*")
						{
							if (tmpMask.IndexOf('*')>=0) 
							{
								// Removing every '*' turns the pattern into a substring match. For
								// example, "*.txt;report" gives (v.OrigName Like '%.txt%') OR
								// (v.OrigName Like '%report%'), where v is sqlView.
								sMaskThis = tmpMask.Replace("*","");
								if (sFilenameWhere!=null) 
								{
									sFilenameWhere += " OR ";
								}
								sFilenameWhere += "(" + sqlView + ".OrigName Like '%" + sMaskThis + "%')";
							} 
							else 
							{
								if (sFilenameWhere!=null) 
								{
									sFilenameWhere += " OR ";
								}
								sFilenameWhere += "(" + sqlView +  ".OrigName Like '%" + tmpMask + "%')";
							}
						}
					}
					if (sFilenameWhere != null)
					{
						// The parentheses keep the OR group together when it is ANDed with the
						// other conditions.
						sFilenameWhere = "(" + sFilenameWhere + ")";
					}


					// Only rows with Status 2 are returned by the final query.
					sWhere = "(" + sqlView + ".Status = 2) ";


					//Masks and whether to do latest only or not
					if (lngSetID == 0)
					{
						// With all sets and mask "*.doc", this gives SELECT v.* from v WHERE
						// ((v.OrigName Like '%.doc%') AND (v.Status = 2) ), followed by any
						// sSQLDate conditions.
						sSQL = "SELECT " + sqlView + ".* from " + sqlView;

						if (sMask=="" || sMask=="*.*" || sMask=="*") 
						{
							//No masks given
								sSQL += " WHERE " + sWhere;
						} 
						else 
						{
							//masks given
								sSQL += " WHERE (" + sFilenameWhere + " AND " + sWhere + ")";
						}

						if (sSQLDate != null) 
						{
							sSQL += sSQLDate;
						}

					}
					else
					{
						// For a single set, the WHERE opens with the set test. Extension, name and
						// status conditions follow, then sSQLDate, and one closing parenthesis
						// wraps them all.
						sSQL = "SELECT " + sqlView + ".* from " + sqlView + " WHERE (";
						if (sSetIDWhere != null) 
						{
							sSQL += sSetIDWhere; 
						}
						if (sExtWhere != null)
						{
								sSQL += " AND " + sExtWhere;
						}
						if (sFilenameWhere != null)
						{ 
							sSQL += " AND " + sFilenameWhere;
						}
							sSQL += " AND "  + sWhere;
					   
						if (sSQLDate != null) 
						{
							sSQL += sSQLDate;
						}
						sSQL += ") ";
					}

					try
					{
						// The reader is returned to the caller still open, so the caller is
						// responsible for closing it.
						Manager.WriteLog("QUERY 8 - " + sSQL);

						System.Data.SqlClient.SqlConnection conn = new System.Data.SqlClient.SqlConnection(_ConnString);
						System.Data.SqlClient.SqlCommand cmd = new System.Data.SqlClient.SqlCommand(sSQL, conn);
						conn.Open ();
						dataReader = cmd.ExecuteReader();

					}
					catch(System.Exception ex) 
					{
						Manager.WriteLog("Error in QUERY 8 - " + ex.Message);
					}

				} 
				catch (System.Exception ex) 
				{
				}
				
			}
			
			// Returns null when the "-1" query, the final query or the outer block failed.
			return dataReader;
		}
		#endregion

	}
}
