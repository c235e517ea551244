/*
 * Turns the user's restore choices into SQL over the backup catalog, then loads each matching row
 * into cRestoreList as a cRestore entry. RestoreQuery drops and recreates saved queries on the
 * oleDB connection (FullCatalogBySet, qryGetLatestBySet, qryGetLatest, FullCatalogLatest,
 * FullCatalogLatestBySet). These apply the set, date range and backup location filters and, for
 * "latest only", keep the newest row per OrigName. It then runs a final SELECT for rows flagged
 * for restore and returns an open reader, or null on error. get_Million_Data reads that reader to
 * the end, fills Manager's VMware and last-ID fields, and closes it. update_FileIndex separately
 * stores the position of the last backslash of each unindexed Catalog file name.
 */
using System;
using System.Collections;
using System.Data;
using System.IO;
using System.Windows.Forms;
using System.Data.OleDb;
using Microsoft.Win32;
using System.Timers;

namespace Restore.UIControls
{
	public partial class RestoreUIControl : UserControl 
	{
		#region restore modules
		#region Collection
		/// <summary>
		/// Reads every row of a reader from RestoreQuery, turning each column into a typed value
		/// with a default for DBNull or an empty string, and appends one cRestore per row to
		/// cRestoreList. A null reader adds nothing. Any conversion failure, for example an ID
		/// outside Int32 range, jumps to the outer catch, which logs it and stops loading. Rows
		/// already added stay in the list.
		/// </summary>
		private void get_Million_Data(OleDbDataReader oleReader)
		{
			try
			{
				Manager.WriteLog("CALLING get_Million_Data(UI)...");

				long catalogID;
				long intCatCnt = 0;
				bool bLPathID = false;
				long lngLatestLPathID = 0;
				string subFolder;
				int patch;
				int intEncryptMethod = 0;
				string strPlugin = "";
				string origName;
				string fullPFolder;
				string patchName;
				bool bPatchExists = false;
				string tDependentFolder;

				// strLPBSID is cleared here and then set to each row's catalog ID, so after the
				// loop it holds the ID of the last row read.
				Manager.strLPBSID = "";
				// lngSetID here is the control's member, not a parameter, so strLPID reflects
				// whatever set the control currently holds.
				Manager.strLPID = lngSetID.ToString();

				string strVM = "";

				// arrVM gathers the distinct VMware plugin paths seen while reading; strVM above
				// remembers the current VMware file across rows.
				ArrayList arrVM = new ArrayList();
				ArrayList arrVMBackup = new ArrayList();

				if (oleReader != null)
				{
					#region Millionaire
					// Each Read advances one row; the row count intCatCnt grows once per row and
					// drives the status text.
					while (oleReader.Read())
					{
						// A missing ID becomes 0 rather than failing, so such a row is still added
						// to the list.
						if (oleReader["ID"] == null || oleReader["ID"] == System.DBNull.Value)
						{
							catalogID = 0;
						}
						else
						{
							catalogID = Convert.ToInt32(oleReader["ID"]);
						}
						origName = "";
						if (Manager.strLPBSID == "")
						{
							Manager.strLPBSID = catalogID.ToString();
						}
						else
						{
							Manager.strLPBSID = catalogID.ToString();
						}
						cRestore collRestore;

						#region LPath ID
						string strLPathID = "";
						if (oleReader["LPathID"] == null || oleReader["LPathID"] == System.DBNull.Value)
						{
							strLPathID = "";
						}
						else
						{
							strLPathID = Convert.ToString(oleReader["LPathID"]);
						}

						// Reset for every row so an LPathID from an earlier row cannot carry over.
						lngLatestLPathID = 0;

						bLPathID = false;
						// Only a non-empty value other than "0" counts as a real LPathID; for "17"
						// bLPathID becomes true and lngLatestLPathID 17, while "", DBNull or "0"
						// leave false and 0.
						if (!String.IsNullOrEmpty(strLPathID) && strLPathID.Trim() != "0")
						{
							bLPathID = true;
							lngLatestLPathID = Convert.ToInt32(strLPathID);
							Manager.WriteLog("LPathID - " + lngLatestLPathID.ToString());
						}
						#endregion

						#region origname
						// Convert.ToString reads a DBNull OrigName as an empty string, so such a
						// row is still loaded.
						origName = Convert.ToString(oleReader["OrigName"]);
						if (origName == String.Empty)
						{
							if (!oleReader["OrigName"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["OrigName"]) != "")
							{
								origName = Convert.ToString(oleReader["OrigName"]);
							}
							else
							{
								origName = "";
							}
						}
						#endregion

                        string fileName;
						#region local file
						// The stored File value wins; when it is null or empty the row falls back
						// to OrigName as its file name.
						if (!oleReader["File"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["File"]) != "")
						{
							fileName = Convert.ToString(oleReader["File"]);
						}
						else
						{
							fileName = origName;
						}
						#endregion

						#region filename
                        if (!oleReader["File"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["File"]) != "")
						{
							fileName = Convert.ToString(oleReader["File"]);
						}
						else
						{
							fileName = origName;
						}
						#endregion

						#region extension
                        string extension;
						if (!oleReader["Extension"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["Extension"]) != "")
						{
							extension = Convert.ToString(oleReader["Extension"]);
						}
						else
						{
							extension = "";
						}

						#endregion

						#region setnameid
                        long setnameID;
						// This pattern repeats for each column: DBNull or an empty string gives
						// the default (0, "", DateTime.Now), otherwise the value is converted.
						if (!oleReader["SetNameID"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["SetNameID"]) != "")
						{
							setnameID = Convert.ToInt32(oleReader["SetNameID"]);
						}
						else
						{
							setnameID = 0;
						}
						#endregion

						#region datestamp
                        DateTime dtModified;
						// A row with no DateStamp is stamped with the current time, so it sorts as
						// if just modified.
						if (!oleReader["DateStamp"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["DateStamp"]) != "")
						{
							dtModified = Convert.ToDateTime(oleReader["DateStamp"]);
						}
						else
						{
							dtModified = DateTime.Now;
						}
						#endregion

						#region attributes
                        string attrib;
						// Attributes are kept in the catalog in a form that DecryptString turns
						// back into text before use.
						if (!oleReader["Attributes"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["Attributes"]) != "")
						{
							attrib = DecryptString(Convert.ToString(oleReader["Attributes"]));
						}
						else
						{
							attrib = "";
						}
						#endregion

						#region storemethod
                        int storeMeth;
						if (!oleReader["StoreMethod"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["StoreMethod"]) != "")
						{
							storeMeth = Convert.ToInt16(oleReader["StoreMethod"]);
						}
						else
						{
							storeMeth = 0;
						}
						#endregion

                        string storename;
						// StoreMethod 0 builds the stored name from Filename plus Extension, e.g.
						// Filename "abc" and Extension "txt" give "abc.txt", and an empty
						// Extension gives "abc."; any other method uses the StoreName column as
						// stored.
						if (storeMeth == 0)
						{
							if (!oleReader["Filename"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["Filename"]) != "")
							{
								storename = Convert.ToString(oleReader["Filename"]) + "." + extension;
							}
							else
							{
								storename = "";
							}
						}
						else
						{
							if (!oleReader["StoreName"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["StoreName"]) != "")
							{
								storename = Convert.ToString(oleReader["StoreName"]);
							}
							else
							{
								storename = "";
							}
						}

						#region encryptmethod
						if (!oleReader["EncryptMethod"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["EncryptMethod"]) != "")
						{
                            intEncryptMethod = Convert.ToInt16(oleReader["EncryptMethod"]);
						}
						else
						{
							intEncryptMethod = 0;
						}
						#endregion

						#region subfolder
						if (!oleReader["SubFolder"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["SubFolder"]) != "")
						{
							subFolder = Convert.ToString(oleReader["SubFolder"]);
						}
						else
						{
							subFolder = "";
						}
						#endregion

						#region origsize
                        double origSize;
						if (!oleReader["OrigSize"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["OrigSize"]) != "")
						{
							origSize = Convert.ToDouble(oleReader["OrigSize"]);
						}
						else
						{
							origSize = 0.0;
						}
						#endregion

						#region prepsize
                        double prepSize;
						if (!oleReader["PrepSize"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["PrepSize"]) != "")
						{
							prepSize = Convert.ToDouble(oleReader["PrepSize"]);
						}
						else
						{
							prepSize = 0.0;
						}
						#endregion

						#region patch
						if (!oleReader["Patch"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["Patch"]) != "")
						{
							patch = Convert.ToInt32(oleReader["Patch"]);
						}
						else
						{
							patch = 0;
						}
						#endregion

						#region plugin
						if (!oleReader["Plugin"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["Plugin"]) != "")
						{
							strPlugin = Convert.ToString(oleReader["Plugin"]);
						}
						else
						{
							strPlugin = "";
						}
						#endregion

						#region DependentFolder
						if (!oleReader["DependentFolder"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["DependentFolder"]) != "")
						{
							tDependentFolder = Convert.ToString(oleReader["DependentFolder"]);
						}
						else
						{
							tDependentFolder = "";
						}
						// A DependentFolder of exactly "Full" is kept as an empty string.
						if (tDependentFolder == "Full")
						{
							tDependentFolder = "";
						}
						#endregion

						#region FullFolderPath
						if (!oleReader["FullPFolder"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["FullPFolder"]) != "")
						{
							fullPFolder = Convert.ToString(oleReader["FullPFolder"]);
						}
						else
						{
							fullPFolder = "";
						}
						#endregion

                        string strServerPatchFile = "";
						#region PatchName
						// With a PatchName, the server patch path is the patch reference folder,
						// run through AppendBS, followed by the patch name; with none, the path
						// stays null so the existence check below is skipped.
						if (!oleReader["PatchName"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["PatchName"]) != "")
						{
							patchName = Convert.ToString(oleReader["PatchName"]);
							if (patchName != null || patchName != "" || patchName != " ")
							{
								strServerPatchFile = AppendBS(getPatchRefPath()) + patchName;
							}
						}
						else
						{
							strServerPatchFile = null;
						}
						#endregion

						#region PatchFileExists
						// bPatchExists is recomputed per row and is true only when a patch path
						// was built and that file exists on disk.
						bPatchExists = false;
						if (strServerPatchFile != null && File.Exists(strServerPatchFile))
						{
							bPatchExists = true;
						}
						#endregion
						#region SetName
						// Rows whose set is named "VMware" get special handling. strPlugin is
						// rebuilt from the remembered VMware file strVM by replacing its
						// FileNameOnly part with that of origName, so related files share strVM's
						// folder.
						if (!oleReader["SetName"].Equals(System.DBNull.Value) && Convert.ToString(oleReader["SetName"]) == "VMware")
						{
							// The first VMware row, or one after a non-VMware row, starts a new
							// strVM from its own fileName.
							if (strVM == "")
							{
								strVM = fileName;
								strPlugin = strVM.Replace(FileNameOnly(strVM), FileNameOnly(origName));
							}
							else
							{
								// strPlugin was just read from this row's Plugin column, so a row
								// pointing at the remembered strVM keeps it; any other row starts
								// a new strVM from its own fileName.
								if (strPlugin == strVM)
								{
									strPlugin = strVM.Replace(FileNameOnly(strVM), FileNameOnly(origName));
								}
								else
								{
									strVM = fileName;
									strPlugin = strVM.Replace(FileNameOnly(strVM), FileNameOnly(origName));
								}
							}

							string strVMName = "VMware - " + FileNameOnly(strVM).Replace(".vmx", "");

							if (strServerPatchFile != null)
							{
								strServerPatchFile = strServerPatchFile.Replace("BitBackup", "VMBackup");
							}
							// Whatever the replace above produced, a VMware row's patch name
							// passed on to cRestore is the literal "VMBackup".
							strServerPatchFile = "VMBackup";

							// The plugin path is added only if not already listed, so arrVM holds
							// each VMware path once.
							if (arrVM.Count > 0)
							{
								if (!arrVM.Contains(strPlugin))
								{
									arrVM.Add(strPlugin);
								}
							}
							else
							{
								arrVM.Add(strPlugin);
							}

							// Any VMware row marks the whole restore as a VM backup and records
							// that row's origName as the VM file path; the last VMware row read
							// wins.
							Manager.strVMFilePath = origName;
							Manager.bSIsVMBackup = true;
						}
						else
						{
							strVM = "";
						}
						#endregion

						// fileName is passed both as the file and as the local file, with no
						// server error, bRestore false and an empty level.
						collRestore = new cRestore(
							catalogID,
							fileName,
							extension,
							subFolder,
							setnameID,
							dtModified,
							attrib,
							fileName,//local file
							storeMeth,
							storename,
							intEncryptMethod,
							strPlugin,//plugin
							origName,
							origSize,
							prepSize,
							patch,
							"",//servError
							false,//bRestore
							"",//level
							lngLatestLPathID);

						// These values are not taken by the constructor and are set on the new
						// entry before it is added to the list.
						collRestore.bPathID = bLPathID;
						collRestore.FullPFolder = fullPFolder;
						collRestore.PatchName = strServerPatchFile;
						collRestore.bPatchExists = bPatchExists;
						collRestore.DependentFolder = tDependentFolder;

						string strerrMainWhile = collRestore.FileName;

						string strerr = Convert.ToString(collRestore.DateStamp);
						cRestoreList.Add(collRestore);

						intCatCnt++;
						// With bLoadCustom the status prefix comes from the "restore" section of
						// langfile, defaulting to "Restoring ..."; after the third row the status
						// reads "Restoring ... (3) file(s)".
						if (bLoadCustom)
						{
							sMsg1 = GetIniFileString(langfile, "restore", "MsgLoading", "Restoring ...");
						}
						else
						{
							sMsg1 = "Restoring ...";
						}
						AddStatus(sMsg1 + " (" + intCatCnt + ") file(s)");
						// Pumping messages once per row keeps the form responsive and lets the
						// status line repaint during a long load.
						Application.DoEvents();
					}
					// The reader is closed here only after the last row has been read.
					oleReader.Close();
					#endregion
				}
			}
			catch (Exception excpError)
			{
				Manager.WriteLog("Excp(get_Million_Data(UI)) - " + excpError.Message);
			}
		}
		#endregion
		#region RestoreQuery
		/// <summary>
		/// Builds the restore selection and returns an open data reader over it, or null when the
		/// selection or its execution fails. The caller must read and close it; get_Million_Data
		/// does both. sMask is a ';'-separated list of name patterns, or "-1" to return every row
		/// already flagged for restore. The other arguments drive set, date and backup location
		/// filters.
		/// </summary>
		private OleDbDataReader RestoreQuery(long lngSetID, bool bLatestOnly, string sMask, DateTime dtFrom, DateTime dtTo, bool bAllSets, bool bAllDate, string sDateSearch, string sBackupLocation)
		{
			Manager.WriteLog("CALLING RestoreQuery(UI)...");

			int intCharacter = 0;
			string strExtensionFilter = null;

			// One command object is reused for every DDL statement and for the final SELECT, each
			// time replacing CommandText.
			OleDbCommand ole_Cmd = new OleDbCommand();
			OleDbDataReader oleReader = null;

			string strSQLrestore = null;
			string strPattern = null;
			string strWhere = null;
			string strSetWhere = null;
			string strExtensionWhere = null;
			string strNameWhere = null;
			string strRestoreWhere;
			string strQuery;
			string sTable;
			// strWhereOrAnd starts as " WHERE" and switches to " AND" once a condition is added, so
			// later conditions join the same clause.
			string strWhereOrAnd = " WHERE";
			string strName = null;

			System.Globalization.CultureInfo enUS = new System.Globalization.CultureInfo("en-US");

			Manager.WriteLog("sMask - " + sMask);

			// Mask "-1" skips all saved-query work and reads FullCatalog rows whose Restore flag
			// is -1 and Status is 2. An error here is shown in a message box and the method
			// returns null.
			if (sMask == "-1")
			{
				#region all files
				try
				{
					ole_Cmd.Connection = this.oleDB;
					ole_Cmd.CommandText = "SELECT * FROM FullCatalog WHERE [Restore] = -1 AND [Status] = 2";
					Manager.WriteLog("QUERY 1 - " + ole_Cmd.CommandText);
					if (ole_Cmd.Connection.State != ConnectionState.Open)
					{
						ole_Cmd.Connection.Open();
					}
					oleReader = ole_Cmd.ExecuteReader();
				}
				catch (System.Exception excpError)
				{
					MessageBox.Show("Error in Restore File Selection " +
					", Error:" + excpError.Message + " in RestoreQuery(Mask:-1)");
				}
				#endregion
			}
			else
			{
				ole_Cmd.Connection = this.oleDB;

				#region Delete query
				// The saved queries are dropped through DeleteQuery before being recreated below;
				// a failure is only logged so the rebuild still goes on.
				try
				{
					DeleteQuery("qryGetLatestBySet");
					DeleteQuery("qryGetLatest");
				}
				catch (System.Exception excpError)
				{
					Manager.WriteLog("Error - " + excpError.Message);
				}
				#endregion

				#region core query
				try
				{
					// sTable names the saved query that the final SELECT reads from; it is
					// reassigned below according to bLatestOnly and lngSetID.
					sTable = "FullCatalogBySet";

					DeleteQuery(sTable);

					#region create procedure 1

					try
					{
						// The first definition of FullCatalogBySet joins each catalog row to its
						// set to expose the set name as SetName, with no filter.
						strSQLrestore = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], " +
						"FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, " +
						"FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, " +
						"FullCatalog.FullPFolder, FullCatalog.OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation ";
						strSQLrestore = strSQLrestore + "FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID ";

						// CREATE PROC stores the SELECT as a named saved query in the catalog
						// database; each such step has its own try so one failure is logged and
						// the next still runs.
						ole_Cmd.CommandText = "CREATE PROC " + sTable + " AS " + strSQLrestore;
						Manager.WriteLog("QUERY 2 - " + ole_Cmd.CommandText);
						if (ole_Cmd.Connection.State != ConnectionState.Open)
						{
							ole_Cmd.Connection.Open();
						}
						ole_Cmd.ExecuteNonQuery();
					}
					catch (System.Exception excpError)
					{
						Manager.WriteLog("Error - " + excpError.Message);
					}

					#endregion

					#region create procedure 2

					try
					{
						// qryGetLatestBySet groups FullCatalogBySet, created just above, by
						// OrigName and keeps the highest DateStamp and the highest ID of each
						// group separately.
						ole_Cmd.CommandText = "CREATE PROC qryGetLatestBySet AS " +
						"SELECT FullCatalogBySet.OrigName AS OrigName, " +
						"Max(FullCatalogBySet.DateStamp) AS DateStamp, " +
						"Max(FullCatalogBySet.ID) AS ID " +
						"From FullCatalogBySet GROUP BY FullCatalogBySet.OrigName;";
						Manager.WriteLog("QUERY 3 - " + ole_Cmd.CommandText);
						if (ole_Cmd.Connection.State != ConnectionState.Open)
						{
							ole_Cmd.Connection.Open();
						}
						ole_Cmd.ExecuteNonQuery();
					}
					catch (System.Exception excpError)
					{
						Manager.WriteLog("Error - " + excpError.Message);
					}

					#endregion

					#region create procedure 4

					// qryGetLatest applies the same grouping to all of FullCatalog, narrowed by
					// the date and backup location filters added next.
					string strRestoreQueryO = "CREATE PROC qryGetLatest AS " +
					"SELECT FullCatalog.OrigName AS OrigName, " +
					"Max(FullCatalog.DateStamp) AS DateStamp, " +
					"Max(FullCatalog.ID) AS ID " +
					"FROM FullCatalog ";

					// Date filters use the en-US culture so month comes before day. MDB catalogs
					// wrap the value in #...# date literals and MSSQL in quotes; other database
					// types add no date condition.
					if (!bAllDate)
					{
						// "Before Date" gives only an upper bound at dtFrom; every other mode adds
						// a lower bound at dtFrom, and "Between Dates" or "On Date" then add an
						// upper bound.
						if (sDateSearch == "Before Date")
						{
							if (intDBType == Manager.eDataBaseType.MDB)
							{
								strRestoreQueryO = strRestoreQueryO + strWhereOrAnd + " FullCatalog.DateStamp <= #" + dtFrom.ToString(enUS) + "# ";
							}
							else if (intDBType == Manager.eDataBaseType.MSSQL)
							{
								strRestoreQueryO = strRestoreQueryO + strWhereOrAnd + " FullCatalog.DateStamp <= '" + dtFrom.ToString(enUS) + "' ";
							}
							strWhereOrAnd = " AND";
						}
						else
						{
							if (dtFrom.ToString() != null)
							{
								if (intDBType == Manager.eDataBaseType.MDB)
								{
									strRestoreQueryO = strRestoreQueryO + strWhereOrAnd + " FullCatalog.DateStamp >= #" + dtFrom.ToString(enUS) + "# ";
								}
								else if (intDBType == Manager.eDataBaseType.MSSQL)
								{
									strRestoreQueryO = strRestoreQueryO + strWhereOrAnd + " FullCatalog.DateStamp >= '" + dtFrom.ToString(enUS) + "' ";
								}
								strWhereOrAnd = " AND";
							}
							if (sDateSearch == "Between Dates")
							{
								if (dtTo.ToString() != null)
								{
									if (intDBType == Manager.eDataBaseType.MDB)
									{
										strRestoreQueryO = strRestoreQueryO + strWhereOrAnd + " FullCatalog.DateStamp <= #" + dtTo.ToString(enUS) + "# ";
									}
									else if (intDBType == Manager.eDataBaseType.MSSQL)
									{
										strRestoreQueryO = strRestoreQueryO + strWhereOrAnd + " FullCatalog.DateStamp <= '" + dtTo.ToString(enUS) + "' ";
									}
								}
							}
							else if (sDateSearch == "On Date")
							{
								// "On Date" takes dtFrom plus one day as the upper bound, so with
								// dtFrom at midnight the range runs from that midnight up to and
								// including the next one.
								dtTo = dtFrom.AddDays(1);
								if (intDBType == Manager.eDataBaseType.MDB)
								{
									strRestoreQueryO = strRestoreQueryO + strWhereOrAnd + " FullCatalog.DateStamp <= #" + dtTo.ToString(enUS) + "# ";
								}
								else if (intDBType == Manager.eDataBaseType.MSSQL)
								{
									strRestoreQueryO = strRestoreQueryO + strWhereOrAnd + " FullCatalog.DateStamp <= '" + dtTo.ToString(enUS) + "' ";
								}
								strWhereOrAnd = " AND";
							}
						}
					}
					
					//BackupLocation
					if (sBackupLocation != null)
					{
						// BackupLocation is read as a string of per-location '1' flags: the first
						// character is Server, the second Local and the third Cloud, so "101"
						// matches Server and Cloud. This filter is added only for MDB catalogs.
						if (intDBType == Manager.eDataBaseType.MDB) //MS Access
						{
							if (sBackupLocation == "Local")
							{
								strRestoreQueryO = strRestoreQueryO + strWhereOrAnd + " Mid(FullCatalog.BackupLocation,2,1)='1' ";
							}
							else if (sBackupLocation == "Cloud")
							{
								strRestoreQueryO = strRestoreQueryO + strWhereOrAnd + " Mid(FullCatalog.BackupLocation,3,1)='1' ";
							}
							else if (sBackupLocation == "Server")
							{
								strRestoreQueryO = strRestoreQueryO + strWhereOrAnd + " Mid(FullCatalog.BackupLocation,1,1)='1' ";
							}
						}
						strWhereOrAnd = " AND";
					}

					// Grouping by OrigName gives one row per original file name in qryGetLatest.
					strRestoreQueryO = strRestoreQueryO + " GROUP BY FullCatalog.OrigName";

					try
					{
						ole_Cmd.CommandText = strRestoreQueryO;
						Manager.WriteLog("QUERY 4 - " + ole_Cmd.CommandText);
						if (ole_Cmd.Connection.State != ConnectionState.Open)
						{
							ole_Cmd.Connection.Open();
						}
						ole_Cmd.ExecuteNonQuery();
					}
					catch (System.Exception excpError)
					{
						Manager.WriteLog("Error - " + excpError.Message);
					}

					#endregion

					// With bLatestOnly the final SELECT reads a grouped saved query with one row
					// per OrigName; without it, it reads FullCatalog directly.
					if (bLatestOnly)
					{
						#region latest only = true

						// With no set chosen, FullCatalogLatest is built over all sets.
						if (lngSetID == 0)
						{
							sTable = "FullCatalogLatest";
							DeleteQuery(sTable);

							// For an MDB catalog FullCatalogLatest joins FullCatalog to
							// qryGetLatest on ID and keeps Status 2. For an OrigName with IDs 5
							// and 9 only row 9 passes the join, and First() then picks that row's
							// other columns.
							if (intDBType == Manager.eDataBaseType.MDB) //OLEDB
							{
								strSQLrestore = "SELECT FullCatalog.OrigName AS OrigName, Max(FullCatalog.DateStamp) AS DateStamp, ";
								strSQLrestore = strSQLrestore + "Max(FullCatalog.ID) AS ID, First(FullCatalog.SetNameID) AS SetNameID, First(FullCatalog.Extension) AS Extension, ";
								strSQLrestore = strSQLrestore + "First(FullCatalog.File) AS File, First(FullCatalog.Restore) AS Restore, First(FullCatalog.OrigSize) AS OrigSize, First(FullCatalog.Status) AS Status, ";
								strSQLrestore = strSQLrestore + "First(FullCatalog.PrepSize) AS PrepSize, First(FullCatalog.Attributes) AS Attributes, First(FullCatalog.Filename) AS Filename, ";
								strSQLrestore = strSQLrestore + "First(FullCatalog.StoreMethod) AS StoreMethod, First(FullCatalog.StoreName) AS StoreName, ";
								strSQLrestore = strSQLrestore + "First(FullCatalog.LPathID) AS LPathID, First(FullCatalog.SetName) AS SetName, First(FullCatalog.SubFolder) AS SubFolder, First(FullCatalog.FullPFolder) AS FullPFolder, ";
								strSQLrestore = strSQLrestore + "First(FullCatalog.Plugin) AS Plugin, First(FullCatalog.PatchName) AS PatchName, First(FullCatalog.DependentFolder) as DependentFolder, First(FullCatalog.Patch) AS Patch, First(FullCatalog.EncryptMethod) AS EncryptMethod FROM FullCatalog INNER JOIN qryGetLatest ON ";
								strSQLrestore = strSQLrestore + "qryGetLatest.ID = FullCatalog.ID WHERE FullCatalog.Status = 2 ";
							}
							// The date and location filters are repeated here because
							// FullCatalogLatest reads FullCatalog itself, not only the filtered
							// qryGetLatest; each condition starts with AND after the Status
							// filter.
							if (!bAllDate)
							{
								if (sDateSearch == "Before Date")
								{
									strSQLrestore = strSQLrestore + "AND FullCatalog.DateStamp <= #" + dtFrom.ToString(enUS) + "# ";
								}
								else
								{
									if (dtFrom.ToString() != null)
									{
										strSQLrestore = strSQLrestore + "AND FullCatalog.DateStamp >= #" + dtFrom.ToString(enUS) + "# ";
									}
									if (sDateSearch == "Between Dates")
									{
										if (dtTo.ToString() != null)
										{
											strSQLrestore = strSQLrestore + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(enUS) + "# ";
										}
									}
									else if (sDateSearch == "On Date")
									{
										dtTo = dtFrom.AddDays(1);
										strSQLrestore = strSQLrestore + "AND FullCatalog.DateStamp <= #" + dtTo.ToString(enUS) + "# ";
									}
								}
								if (sBackupLocation != null)
								{
									if (intDBType == Manager.eDataBaseType.MDB)
									{
										if (sBackupLocation == "Local")
										{
											strSQLrestore = strSQLrestore + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
										}
										else if (sBackupLocation == "Cloud")
										{
											strSQLrestore = strSQLrestore + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
										}
										else if (sBackupLocation == "Server")
										{
											strSQLrestore = strSQLrestore + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
										}
									}
								}
							}
							else
							{
								if (sBackupLocation != null)
								{
									if (intDBType == Manager.eDataBaseType.MDB)
									{
										if (sBackupLocation == "Local")
										{
											strSQLrestore = strSQLrestore + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
										}
										else if (sBackupLocation == "Cloud")
										{
											strSQLrestore = strSQLrestore + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
										}
										else if (sBackupLocation == "Server")
										{
											strSQLrestore = strSQLrestore + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
										}
									}
								}
							}

							// Newest rows come first, ordered by DateStamp and then by ID.
							strSQLrestore = strSQLrestore + "GROUP BY FullCatalog.OrigName ORDER BY First(FullCatalog.DateStamp) DESC, First(FullCatalog.ID) DESC;";

							ole_Cmd.CommandText = "CREATE PROC " + sTable + " AS " + strSQLrestore;
							Manager.WriteLog("QUERY 5 - " + ole_Cmd.CommandText);
							if (ole_Cmd.Connection.State != ConnectionState.Open)
							{
								ole_Cmd.Connection.Open();
							}
							try
							{
								ole_Cmd.ExecuteNonQuery();
							}
							catch (System.Exception excpError)
							{
								Manager.WriteLog("Error - " + excpError.Message);
							}
						}
						else
						{
							// For a chosen set, FullCatalogBySet is rebuilt with the set, date and
							// location filters, replacing the unfiltered version created earlier.
							sTable = "FullCatalogBySet";
							DeleteQuery(sTable);

							strSQLrestore = "SELECT FullCatalog.ID, FullCatalog.DateStamp, FullCatalog.SetNameID, FullCatalog.Extension, FullCatalog.[File], " +
							"FullCatalog.[Restore], FullCatalog.Status, FullCatalog.Attributes, FullCatalog.Filename, FullCatalog.StoreMethod, FullCatalog.StoreName, " +
							"FullCatalog.LPathID, FullCatalog.OrigSize, FullCatalog.PrepSize, FullCatalog.TrfResult, FullCatalog.PrepResult, FullCatalog.Patch, " +
							"FullCatalog.FullPFolder, FullCatalog.OrigName, SetNames.Name AS SetName, FullCatalog.SubFolder, FullCatalog.EncryptMethod, FullCatalog.Plugin, FullCatalog.ModifiedDate, FullCatalog.PatchName, FullCatalog.DependentFolder, FullCatalog.BackupLocation " +
							"FROM SetNames INNER JOIN FullCatalog ON SetNames.ID = FullCatalog.SetNameID;";

							// The statement ends with ';', so the text is cut at that semicolon
							// before a WHERE clause is appended.
							intCharacter = strSQLrestore.IndexOf(';');
							if (intCharacter == 0)
							{
								intCharacter = strSQLrestore.Length;
							}

							if (strExtensionFilter != null)
							{
								strSQLrestore = strSQLrestore.Substring(0, intCharacter) + " WHERE FullCatalog.Extension " + strExtensionFilter;
							}
							else
							{
								// The set filter opens the WHERE clause, so each date or location
								// condition after it starts with AND.
								strSQLrestore = strSQLrestore.Substring(0, intCharacter) + " WHERE FullCatalog.SetNameID = " + lngSetID;
							}





							if (!bAllDate)
							{
								if (sDateSearch == "Before Date")
								{
									strSQLrestore = strSQLrestore + " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(enUS) + "# ";
								}
								else
								{
									if (dtFrom.ToString() != null)
									{
										strSQLrestore = strSQLrestore + " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(enUS) + "# ";
									}
									if (sDateSearch == "Between Dates")
									{
										if (dtTo.ToString() != null)
										{
											strSQLrestore = strSQLrestore + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(enUS) + "# ";
										}
									}
									else if (sDateSearch == "On Date")
									{
										dtTo = dtFrom.AddDays(1);
										strSQLrestore = strSQLrestore + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(enUS) + "# ";
									}
								}
							}

							if (sBackupLocation != null)
							{
								if (intDBType == Manager.eDataBaseType.MDB) //MS Access
								{
									if (sBackupLocation == "Local")
									{
										strSQLrestore = strSQLrestore + "AND Mid(FullCatalog.BackupLocation,2,1)='1' ";
									}
									else if (sBackupLocation == "Cloud")
									{
										strSQLrestore = strSQLrestore + "AND Mid(FullCatalog.BackupLocation,3,1)='1' ";
									}
									else if (sBackupLocation == "Server")
									{
										strSQLrestore = strSQLrestore + "AND Mid(FullCatalog.BackupLocation,1,1)='1' ";
									}
								}
							}





							ole_Cmd.CommandText = "CREATE PROC " + sTable + " AS " + strSQLrestore;
							Manager.WriteLog("QUERY 6 - " + ole_Cmd.CommandText);
							if (ole_Cmd.Connection.State != ConnectionState.Open)
							{
								ole_Cmd.Connection.Open();
							}
							try
							{
								ole_Cmd.ExecuteNonQuery();
							}
							catch (System.Exception excpError)
							{
								Manager.WriteLog("Error - " + excpError.Message);
							}

							// FullCatalogLatestBySet keeps, for each OrigName in the filtered set,
							// the row with the highest ID from qryGetLatestBySet, limited to
							// Status 2.
							sTable = "FullCatalogLatestBySet";

							if (intDBType == Manager.eDataBaseType.MDB) //Access
							{
								strSQLrestore = "SELECT FullCatalogBySet.OrigName AS OrigName, Max(FullCatalogBySet.DateStamp) AS DateStamp, ";
								strSQLrestore = strSQLrestore + "Max(FullCatalogBySet.ID) AS ID, First(FullCatalogBySet.SetNameID) AS SetNameID, ";
								strSQLrestore = strSQLrestore + "First(FullCatalogBySet.Extension) AS Extension, First(FullCatalogBySet.OrigSize) AS OrigSize, First(FullCatalogBySet.File) AS File, ";
								strSQLrestore = strSQLrestore + "First(FullCatalogBySet.PrepSize) AS PrepSize, First(FullCatalogBySet.Restore) AS Restore, First(FullCatalogBySet.Status) AS Status, ";
								strSQLrestore = strSQLrestore + "First(FullCatalogBySet.Attributes) AS Attributes, First(FullCatalogBySet.Filename) AS Filename, ";
								strSQLrestore = strSQLrestore + "First(FullCatalogBySet.StoreMethod) AS StoreMethod, First(FullCatalogBySet.StoreName) AS StoreName, ";
								strSQLrestore = strSQLrestore + "First(FullCatalogBySet.LPathID) AS LPathID, First(FullCatalogBySet.SetName) AS SetName, First(FullCatalogBySet.FullPFolder) AS FullPFolder, ";
								strSQLrestore = strSQLrestore + "First(FullCatalogBySet.Plugin) AS Plugin, First(FullCatalogBySet.PatchName) AS PatchName, First(FullCatalogBySet.DependentFolder) as DependentFolder, First(FullCatalogBySet.Patch) AS Patch, First(FullCatalogBySet.SubFolder) AS SubFolder, First(FullCatalogBySet.EncryptMethod) AS EncryptMethod ";
								strSQLrestore = strSQLrestore + "From FullCatalogBySet INNER JOIN qryGetLatestBySet ON FullCatalogBySet.ID = qryGetLatestBySet.ID WHERE FullCatalogBySet.Status = 2 ";
							}

							strSQLrestore = strSQLrestore + "GROUP BY FullCatalogBySet.OrigName ORDER BY First(FullCatalogBySet.DateStamp) DESC;";

							DeleteQuery(sTable);

							ole_Cmd.CommandText = "CREATE PROC " + sTable + " AS " + strSQLrestore;
							Manager.WriteLog("QUERY 7 - " + ole_Cmd.CommandText);
							if (ole_Cmd.Connection.State != ConnectionState.Open)
							{
								ole_Cmd.Connection.Open();
							}
							try
							{
								ole_Cmd.ExecuteNonQuery();
							}
							catch (System.Exception excpError)
							{
								Manager.WriteLog("Error - " + excpError.Message);
							}

							sTable = "FullCatalogLatestBySet";
						}
						#endregion
					}
					else
					{
						#region latest only = false

						// Without latest-only, the final SELECT reads FullCatalog, and strWhere
						// collects the date and location conditions, each beginning with AND, to
						// append after the restore condition.
						sTable = "FullCatalog";
						if (!bAllDate)
						{
							if (sDateSearch == "Before Date")
							{
								strWhere = " AND FullCatalog.DateStamp <= #" + dtFrom.ToString(enUS) + "# ";
							}
							else
							{
								if (dtFrom.ToString() != null)
								{
									strWhere = " AND FullCatalog.DateStamp >= #" + dtFrom.ToString(enUS) + "# ";
								}
								if (sDateSearch == "Between Dates")
								{
									if (dtTo.ToString() != null)
									{
										strWhere = strWhere + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(enUS) + "# ";
									}
								}
								else if (sDateSearch == "On Date")
								{
									dtTo = dtFrom.AddDays(1);
									strWhere = strWhere + " AND FullCatalog.DateStamp <= #" + dtTo.ToString(enUS) + "# ";
								}
							}
						}
						if (sBackupLocation != null)
						{
							if (intDBType == Manager.eDataBaseType.MDB) //MS Access
							{
								if (sBackupLocation == "Local")
								{
									strWhere = strWhere + " And Mid(FullCatalog.BackupLocation,2,1)='1' ";
								}
								else if (sBackupLocation == "Cloud")
								{
									strWhere = strWhere + " And Mid(FullCatalog.BackupLocation,3,1)='1' ";
								}
								else if (sBackupLocation == "Server")
								{
									strWhere = strWhere + " And Mid(FullCatalog.BackupLocation,1,1)='1' ";
								}
							}
						}
						strWhereOrAnd = " AND";
						#endregion
					}
					#region where conditions

					// The set condition is prefixed with sTable so it names whichever saved query
					// or table the final SELECT reads.
					if (lngSetID != 0)
					{
						strSetWhere = "(" + sTable + ".SetNameID = " + lngSetID + ")";
					}
					else
					{
						strSetWhere = null;
					}
					if (strExtensionFilter != null)
					{
						strExtensionWhere = "(" + sTable + ".Extension " + strExtensionFilter + ")";
					}

					// Each ';'-separated mask entry becomes one OrigName Like condition, and the
					// conditions are joined with OR. "*.doc;report" gives (OrigName Like '%.doc%')
					// OR (OrigName Like '%report%').
					string[] sMaskString = sMask.Split(';');
					foreach (string objectName in sMaskString)
					{
						strName = objectName;
						// Single quotes are doubled so a name such as O'Neil stays inside the SQL
						// string literal.
						strName = strName.Replace("'", "''");
						// Empty entries and "*" or "*.*" match everything and add no condition; if
						// every entry is like this, no name filter is applied.
						if (strName != "" && strName != "*.*" && strName != "*")
						{
							if (strName.IndexOf('*') >= 0)
							{
								// Every '*' is removed and the rest is matched as a substring, so
								// "*.txt" becomes Like '%.txt%'.
								strPattern = strName.Replace("*", "");
								if (strNameWhere != null)
								{
									strNameWhere = strNameWhere + " OR ";
								}
								strNameWhere = strNameWhere + "(" + sTable + ".OrigName Like '%" + strPattern + "%')";
							}
							else
							{
								if (strNameWhere != null)
								{
									strNameWhere = strNameWhere + " OR ";
								}
								strNameWhere = strNameWhere + "(" + sTable + ".OrigName Like '%" + strName + "%')";
							}
						}
					}

					// The OR list is wrapped in brackets so it binds as one term when ANDed with
					// the other conditions.
					if (strNameWhere != null)
					{
						strNameWhere = "(" + strNameWhere + ")";
					}

					// Only rows whose Restore flag is -1 are returned by the final SELECT in both
					// branches below.
					strRestoreWhere = "(" + sTable + ".[Restore] = -1) ";

					// Without a set the WHERE holds the name conditions and the restore flag,
					// followed by the date and location conditions from strWhere.
					if (lngSetID == 0)
					{
						strQuery = "SELECT " + sTable + ".* from " + sTable;
						if (strNameWhere == null)
						{
							strQuery = strQuery + " WHERE " + strRestoreWhere;
						}
						else
						{
							strQuery = strQuery + " WHERE (" + strNameWhere + " AND " + strRestoreWhere + ")";
						}

						if (strWhere != null)
						{
							strQuery = strQuery + strWhere;
						}
					}
					else
					{

						// With a set the whole condition is one bracketed group starting with the
						// set filter, followed by extension, name, restore and strWhere parts.
						strQuery = "SELECT " + sTable + ".* from " + sTable + " WHERE (";
						if (strSetWhere != null)
						{
							strQuery = strQuery + strSetWhere;
						}
						if (strExtensionWhere != null)
						{
							strQuery = strQuery + " AND " + strExtensionWhere;
						}

						if (strNameWhere != null)
						{
							strQuery = strQuery + " AND " + strNameWhere;
						}
						strQuery = strQuery + " AND " + strRestoreWhere;
						if (strWhere != null)
						{
							strQuery = strQuery + strWhere;
						}
						strQuery = strQuery + ") ";
					}

					ole_Cmd.CommandText = strQuery;
					Manager.WriteLog("QUERY 8 - " + ole_Cmd.CommandText);

					if (ole_Cmd.Connection.State != ConnectionState.Open)
					{
						ole_Cmd.Connection.Open();
					}
					// Messages are pumped before and after ExecuteReader so the UI can repaint
					// around a possibly slow query.
					try
					{
						Manager.WriteLog("Application.DoEvents()...");
						Application.DoEvents();
						oleReader = ole_Cmd.ExecuteReader();
						Application.DoEvents();
						Manager.WriteLog("Application.DoEvents()...");
					}
					catch (System.Exception excpError)
					{
						// On failure the method returns null, which get_Million_Data treats as no
						// rows.
						oleReader = null;
						Manager.WriteLog("Error - " + excpError.Message);
					}
					#endregion
				}
				catch (System.Exception excpError)
				{
					Manager.WriteLog("Error in RestoreQuery() - " + excpError.Message);
				}
				#endregion
			}

			// The connection is left open for the returned reader.
			return oleReader;
		}
		#endregion
		#region update_FileIndex
		/// <summary>
		/// Fills Catalog.FileIndex for rows with ID above lngFileIndexCatID that have no FileIndex,
		/// no LPathID and a FileName. The value stored is the zero-based position of the last
		/// backslash in FileName.
		/// </summary>
		private void update_FileIndex()
		{
			DataTable dTable = new DataTable();
			int iCatalogID;
			int iPos = 0;
			string fName, fileName;
			string strtmp = String.Empty;

			try
			{
				// lngFileIndexCatID sets the lower bound, so only rows with a larger ID are picked
				// up.
				fileName = "SELECT [ID], [Filename] FROM [Catalog] WHERE ([FileIndex] IS Null or [FileIndex]= 0) " +
						"AND (LPathID IS NULL OR LPathID = 0) AND ([FileName] IS NOT NULL or [FileName]<> '') " +
						"AND  [ID] > " + lngFileIndexCatID;

				dTable = get_Data(fileName);
				if (dTable != null)
				{
					if (dTable.Rows.Count > 0)
					{
						// Each row is handled in its own try, so a bad row is logged and the loop
						// goes on with the next one.
						for (Int32 iCnt = 0; iCnt < dTable.Rows.Count; iCnt++)
						{
							Application.DoEvents();

							strtmp = "";
							iCatalogID = 0;
							iPos = 0;

							try
							{
								strtmp = Convert.ToString(dTable.Rows[iCnt]["FileName"]);

								if (!String.IsNullOrEmpty(strtmp))
								{
									// For "C:\data\a.txt" the last backslash is at index 7, so
									// FileIndex becomes 7; a name without a backslash keeps iPos
									// 0.
									if (strtmp.Contains("\\"))
									{
										iPos = strtmp.LastIndexOf("\\");
									}

									// A DBNull ID becomes 0, which the check below rejects.
									iCatalogID = Convert.ToInt32((dTable.Rows[iCnt]["ID"] == DBNull.Value ? 0 : Convert.ToInt32(dTable.Rows[iCnt]["ID"])));

									// Only rows with a positive ID and a backslash after the first
									// character are updated; the others keep their FileIndex
									// unchanged.
									if (iCatalogID > 0 && iPos > 0)
									{
										fName = "UPDATE [CATALOG] SET [FileIndex] = " + iPos + " WHERE [ID] = " + iCatalogID;
										set_Data(fName);
									}
								}
							}
							catch (Exception excpError)
							{
								Manager.WriteLog("Excp(add_FileIndex) - " + excpError.Message);
							}
						}
					}
				}
			}
			catch (Exception excpError)
			{
				Manager.WriteLog("Excp(add_FileIndex) - " + excpError.Message);
			}
		}
		#endregion
		#endregion
	}
}
