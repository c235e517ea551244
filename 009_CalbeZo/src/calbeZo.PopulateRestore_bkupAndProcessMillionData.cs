/*
 * PopulateRestore_bkup takes a restore entry and returns a new one filled with the rows it depends
 * on. For PatchType 2, or a file with a dependent folder, it finds the base file's FullCatalog
 * row. It then reads the Patch table for the base patch file and checks that this file is on disk.
 * For the SQL Server plug-in it reads the instance and login from SetNames. All queries share the
 * oleDB connection and one OleDbCommand, which is reopened when not open and whose readers are
 * closed before the next query on the normal path. process_Million_Data reads the Preferences row
 * through the database type that Manager.DBType names and passes it, with local and reference
 * paths, to GarleVikUI.FTPParameters.
 */
using System;
using System.Windows.Forms;

namespace CalbeZo
{
	public partial class calbeZo : Form
	{
		#region Event Handlers

		/// <summary>
		/// Builds the result only from cRestCopy's fields plus the lookups below, and only reads
		/// from cRestCopy. On success HasFullInformation is 1. On any exception the message is
		/// logged and a bare cRestore with HasFullInformation 2 is returned, so callers must check
		/// that flag before trusting the other fields.
		/// </summary>
		private Restore.UIControls.cRestore PopulateRestore_bkup(Restore.UIControls.cRestore cRestCopy)
		{
			
			Restore.UIControls.Manager.WriteLog("CALLING PopulateRestore(cRestore)...");
			string fileName = null,
				extension,
				subfolder,
				fileAttrib = null,
				storeName = null,
				baseName=null,
				baseExt=null,
				fullPath=null,
				plugIn;
			// The base locals keep these initial values when no base row is found, and for
			// PatchType 2 or a dependent folder they are still passed to AddBaseInfo in that case.
			long rcdID = 0, snID = 0, baseID = 0, baseSnID = 0, patchType, pathID = 0;
			DateTime dateStamp;
			DateTime baseDateStamp;
			baseDateStamp = new DateTime();
			string baseAttrib = null;
			int storeMethod = 0;
			int baseStoreMethod = 0;
			string storeLoc = null;
			int encryptMethod = 0;
			int baseEncryptMethod = 0;
			string baseSubfolder = null;
			string sqlQuery = null;
			double origSize = 0, prepSize = 0;
			double baseOrigSize = 0, basePrepSize = 0;
			string basePath=null,
				dependPath=null,
				exactSubFolder=null,
				basePatchName=null,
				fullPFolder;
			bool baseExists=false;
			bool patchExists = false;
			bool hasLongPath;
			long patch = 0;
			string depFolder=null;
			bool bHasDepFolder = false;
			long baseLPathID = 0;
			string SQLInstance, SQLUser, SQLPass;
			SQLInstance = "";
			SQLUser = "";
			SQLPass = "";
			Restore.UIControls.cRestore myRestore;
			try
			{
				System.Data.OleDb.OleDbCommand oleCmd = new System.Data.OleDb.OleDbCommand();
				oleCmd.Connection = oleDB;

				rcdID = cRestCopy.RcdID;
				// When bPathID is set, the catalogue queries below match on LongPathID instead of
				// Filename.
				hasLongPath = cRestCopy.bPathID;
				pathID = cRestCopy.LPathID;
				fileName = cRestCopy.FileName;
				fullPath = cRestCopy.File;
				extension = cRestCopy.Ext;
				snID = cRestCopy.SNID;
				dateStamp = cRestCopy.DateStamp;
				fileAttrib = cRestCopy.Attrib;
				storeMethod = cRestCopy.StoreMethod;
				storeLoc = cRestCopy.StoreName;
				encryptMethod = cRestCopy.EncryptMethod;
				subfolder = cRestCopy.SubFolder;
				origSize = cRestCopy.OrigSize;
				prepSize = cRestCopy.PrepSize;
				patchType = cRestCopy.PatchType;
				plugIn = cRestCopy.PlugIn;

				depFolder = cRestCopy.DependentFolder;

				fullPFolder = cRestCopy.FullPFolder;

				patchExists = cRestCopy.bPatchExists;

				//normal file with patch
				if (patchType == 1)
				{
					// Names longer than 255 characters are cut to their first 250 before matching
					// the Patch table's FileName. For example, a 300-character name is matched on
					// characters 0 to 249, while a 255-character name is matched whole.
					string nameNow;
					if (fileName.Length > 255)
						nameNow = fileName.Substring(0, 250);
					else
						nameNow = fileName;

					// Single quotes are doubled so the name stays inside the SQL string literal.
					// Only Patch rows with PatchStatus 0 in the same set are considered.
					sqlQuery = "SELECT * FROM Patch WHERE FileName = '" + nameNow.Replace("'", "''") + "' AND SetNameID = " + snID + " AND PatchStatus = 0";
					oleCmd.CommandText = sqlQuery;

					Restore.UIControls.Manager.WriteLog("QUERY 1 - " + oleCmd.CommandText);

					// The connection may be closed at this point, so it is opened before the
					// reader runs; the same check repeats before every query below.
					if (oleCmd.Connection.State != System.Data.ConnectionState.Open)
						oleCmd.Connection.Open();

					System.Data.OleDb.OleDbDataReader oleRd1 = oleCmd.ExecuteReader();
					if ((oleRd1.HasRows))
					{
						// Rows are read until the one whose CatalogID matches; the loop stops
						// there, so that row decides baseExists.
						while (oleRd1.Read())
						{
							if ((rcdID == oleRd1.GetInt32(oleRd1.GetOrdinal("CatalogID"))))
							{
								// The base patch path is the patch reference folder joined through
								// GarleVikUI.AppendBS with the row's BasePatchName. baseExists
								// reflects whether that file is on disk at this moment.
								basePatchName = GarleVikUI.AppendBS(getPatchRefPath()) + oleRd1.GetString(oleRd1.GetOrdinal("BasePatchName"));
                                baseExists = System.IO.File.Exists(basePatchName);                              
								break;
							}
							else
								baseExists = false;
						}
					}
					oleRd1.Close();
				}
				//normal patch type
				if (patchType == 2)
				{
					// With a FullPFolder the base is searched by folder pattern with LIKE. Without
					// one, the base is the newest earlier row (ID below RcdID) of the same file in
					// the same set. Either way only rows with Patch = 1 qualify, and the newest
					// DateStamp comes first, so the first row read is the chosen base.
					if ((fullPFolder != ""))
					{
						if (hasLongPath)
							sqlQuery = string.Concat("SELECT * FROM FullCatalog WHERE LongPathID = ", pathID, " AND SetNameID = ", snID, " AND SubFolder LIKE '", (fullPFolder ?? "").Replace("'", "''"), "' AND Patch = 1 ORDER BY DateStamp DESC");
						else
							sqlQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + fileName.Replace("'", "''") + "' AND SetNameID = " + snID + " AND SubFolder LIKE '" + (fullPFolder ?? "").Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
					}
					else if (hasLongPath)
						sqlQuery = string.Concat("SELECT * FROM FullCatalog WHERE LongPathID = ", pathID, " AND SetNameID = ", snID, " AND ID < ", rcdID, " AND Patch = 1 ORDER BY DateStamp DESC");
					else
						sqlQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + fileName.Replace("'", "''") + "' AND SetNameID = " + snID + " AND ID < " + rcdID + " AND Patch = 1 ORDER BY DateStamp DESC";
					oleCmd.CommandText = sqlQuery;

					Restore.UIControls.Manager.WriteLog("QUERY 2 - " + oleCmd.CommandText);

					if (oleCmd.Connection.State != System.Data.ConnectionState.Open)
						oleCmd.Connection.Open();

					System.Data.OleDb.OleDbDataReader oleRd1 = oleCmd.ExecuteReader();
					// When nothing matched, the query is retried with the exact SubFolder that
					// FirstSlash derives from fullPFolder. Without a FullPFolder, the retry is the
					// same ID-based query as before.
					if (!oleRd1.HasRows)
					{
						if ((fullPFolder != ""))
						{
							exactSubFolder = FirstSlash(fullPFolder);
							if (hasLongPath)
								sqlQuery = string.Concat("SELECT * FROM FullCatalog WHERE LongPathID = ", pathID, " AND SetNameID = ", snID, " AND SubFolder = '", exactSubFolder.Replace("'", "''"), "' AND Patch = 1 ORDER BY DateStamp DESC");
							else
								sqlQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + fileName.Replace("'", "''") + "' AND SetNameID = " + snID + " AND SubFolder = '" + exactSubFolder.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";
						}
						else if (hasLongPath)
							sqlQuery = string.Concat("SELECT * FROM FullCatalog WHERE LongPathID = ", pathID, " AND SetNameID = ", snID, " AND ID < ", rcdID, " AND Patch = 1 ORDER BY DateStamp DESC");
						else
							sqlQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + fileName.Replace("'", "''") + "' AND SetNameID = " + snID + " AND ID < " + rcdID + " AND Patch = 1 ORDER BY DateStamp DESC";
						// The first reader is closed before the same command is run again on this
						// connection.
						oleRd1.Close();
						oleCmd.CommandText = sqlQuery;

						Restore.UIControls.Manager.WriteLog("QUERY 3 - " + oleCmd.CommandText);

						if (oleCmd.Connection.State != System.Data.ConnectionState.Open)
							oleCmd.Connection.Open();

						oleRd1 = oleCmd.ExecuteReader();
					}
					if ((oleRd1.HasRows))
					{
						// Only the first row, the newest one, is used as the base file.
						if (oleRd1.Read())
						{
							string nameNow;
							baseLPathID = 0;
							baseID = oleRd1.GetInt32(oleRd1.GetOrdinal("ID"));
							// A null Filename means the base's name is kept in LongPaths. Its
							// LongpathID is saved here, and the name is looked up after this
							// reader is closed.
							if ((oleRd1.GetValue(oleRd1.GetOrdinal("Filename")) == System.DBNull.Value))
								baseLPathID = oleRd1.GetInt32(oleRd1.GetOrdinal("LongpathID"));
							else
								baseName = oleRd1.GetString(oleRd1.GetOrdinal("Filename"));
							baseExt = oleRd1.GetString(oleRd1.GetOrdinal("Extension"));
							baseSnID = oleRd1.GetInt32(oleRd1.GetOrdinal("SetNameID"));
							baseDateStamp = oleRd1.GetDateTime(oleRd1.GetOrdinal("DateStamp"));
							baseAttrib = GarleVikUI.DecryptString(oleRd1.GetString(oleRd1.GetOrdinal("Attributes")));
							if (oleRd1.GetValue(oleRd1.GetOrdinal("StoreMethod")) == System.DBNull.Value)
								baseStoreMethod = 0;
							else
								baseStoreMethod = oleRd1.GetInt32(oleRd1.GetOrdinal("StoreMethod"));
							// Store method 0, or a null StoreMethod, builds the store name from
							// the base row's Filename and the restored file's own extension, not
							// the base row's Extension. For example, Filename "report" with
							// extension "docx" gives "report.docx". Other methods take the
							// StoreName column.
							if ((baseStoreMethod == 0))
								storeName = oleRd1.GetString(oleRd1.GetOrdinal("Filename")) + "." + extension;
							else
								storeName = oleRd1.GetString(oleRd1.GetOrdinal("StoreName"));
							if ((oleRd1.GetValue(oleRd1.GetOrdinal("EncryptMethod")) == System.DBNull.Value))
								baseEncryptMethod = 0;
							else
								baseEncryptMethod = oleRd1.GetInt32(oleRd1.GetOrdinal("EncryptMethod"));
							if ((oleRd1.GetValue(oleRd1.GetOrdinal("SubFolder")) == System.DBNull.Value))
								baseSubfolder = "";
							else
								baseSubfolder = oleRd1.GetString(oleRd1.GetOrdinal("SubFolder"));
							if (oleRd1["OrigSize"] == null || oleRd1["OrigSize"] == System.DBNull.Value)
								baseOrigSize = 0.0;
							else
								baseOrigSize = Convert.ToDouble(oleRd1["OrigSize"]);
							if (oleRd1["PrepSize"] == null || oleRd1["PrepSize"] == System.DBNull.Value)
								basePrepSize = 0.0;
							else
								basePrepSize = Convert.ToDouble(oleRd1["PrepSize"]);
							// nameNow is taken from the base name here; if Filename was null,
							// baseName is still null and nameNow is set from the long path after
							// the LongPaths lookup below.
							if ((baseName != null && baseName.Length > 255))
								nameNow = baseName.Substring(0, 250);
							else
								nameNow = baseName;
							// Closed before LongPaths and Patch are queried through the same
							// command.
							oleRd1.Close();

							// baseLPathID is above 0 only when Filename was null. The LongPath
							// found then becomes baseName and, cut to 250 characters when over
							// 255, the Patch lookup key.
							if (baseLPathID > 0)
							{
								oleCmd.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + baseLPathID;

								Restore.UIControls.Manager.WriteLog("QUERY 4 - " + oleCmd.CommandText);

								if (oleCmd.Connection.State != System.Data.ConnectionState.Open)
									oleCmd.Connection.Open();

								System.Data.OleDb.OleDbDataReader oleRd2 = oleCmd.ExecuteReader();
								if (oleRd2.Read())
									baseName = oleRd2.GetString(oleRd2.GetOrdinal("LongPath"));
								oleRd2.Close();
								nameNow = baseName.Length > 255 ? baseName.Substring(0, 250) : baseName;
							}

							// Patch rows are matched by the base file's name and the restored
							// file's set, then narrowed to the one whose CatalogID equals the base
							// row's ID.
							sqlQuery = "SELECT * FROM Patch WHERE FileName = '" + nameNow.Replace("'", "''") + "' AND SetNameID = " + snID + " AND PatchStatus = 0";
							oleCmd.CommandText = sqlQuery;

							Restore.UIControls.Manager.WriteLog("QUERY 5 - " + oleCmd.CommandText);

							if (oleCmd.Connection.State != System.Data.ConnectionState.Open)
								oleCmd.Connection.Open();

							System.Data.OleDb.OleDbDataReader oleRd = oleCmd.ExecuteReader();
							if ((oleRd.HasRows))
							{
								while (oleRd.Read())
								{
									if ((baseID == oleRd.GetInt32(oleRd.GetOrdinal("CatalogID"))))
									{
										basePatchName = GarleVikUI.AppendBS(getPatchRefPath()) + oleRd.GetString(oleRd.GetOrdinal("BasePatchName"));
										baseExists = System.IO.File.Exists(basePatchName);
										break;
									}
									else
										baseExists = false;
								}
							}
							oleRd.Close();
						}
						else
							oleRd1.Close();
					}
					else
					{
						// This branch runs for PatchType 2 when no base row was found in the
						// catalogue. The first Patch row with this file's own name gives the base
						// patch file, with no CatalogID check.
						oleRd1.Close();
						string nameNow;
						if (fileName.Length > 255)
							nameNow = fileName.Substring(0, 250);
						else
							nameNow = fileName;

						sqlQuery = "SELECT * FROM Patch WHERE FileName = '" + nameNow.Replace("'", "''") + "' AND SetNameID = " + snID + " AND PatchStatus = 0";
						oleCmd.CommandText = sqlQuery;

						Restore.UIControls.Manager.WriteLog("QUERY 6 - " + oleCmd.CommandText);

						if (oleCmd.Connection.State != System.Data.ConnectionState.Open)
							oleCmd.Connection.Open();

						System.Data.OleDb.OleDbDataReader oleRd = oleCmd.ExecuteReader();
						if ((oleRd.HasRows))
						{
							if (oleRd.Read())
							{
								basePatchName = GarleVikUI.AppendBS(getPatchRefPath()) + oleRd.GetString(oleRd.GetOrdinal("BasePatchName"));
								baseExists = System.IO.File.Exists(basePatchName);
							}
						}
						oleRd.Close();
					}
				}
				else if ((depFolder != "" && (depFolder != null) && (depFolder != "Full")))
				{
					// Reached only when PatchType is not 2 and DependentFolder is set to something
					// other than "Full". The dependent copy is searched in that folder, newest
					// first, with no Patch filter.
					bHasDepFolder = true;
					if (hasLongPath)
						sqlQuery = string.Concat("SELECT * FROM FullCatalog WHERE LongPathID = ", pathID, " AND SetNameID = ", snID, " AND SubFolder LIKE '", depFolder.Replace("'", "''"), "' ORDER BY DateStamp DESC");
					else
						sqlQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + fileName.Replace("'", "''") + "' AND SetNameID = " + snID + " AND SubFolder LIKE '" + depFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
					oleCmd.CommandText = sqlQuery;

					Restore.UIControls.Manager.WriteLog("QUERY 7 - " + oleCmd.CommandText);

					if (oleCmd.Connection.State != System.Data.ConnectionState.Open)
						oleCmd.Connection.Open();

					System.Data.OleDb.OleDbDataReader oleRd1 = oleCmd.ExecuteReader();
					if (!oleRd1.HasRows)
					{
						// Fallback to the exact SubFolder from FirstSlash(fullPFolder), as in the
						// patch search above.
						exactSubFolder = FirstSlash(fullPFolder);
						if (hasLongPath)
							sqlQuery = string.Concat("SELECT * FROM FullCatalog WHERE LongPathID = ", pathID, " AND SetNameID = ", snID, " AND SubFolder = '", exactSubFolder.Replace("'", "''"), "' ORDER BY DateStamp DESC");
						else
							sqlQuery = "SELECT * FROM FullCatalog WHERE Filename = '" + fileName.Replace("'", "''") + "' AND SetNameID = " + snID + " AND SubFolder = '" + exactSubFolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
						oleRd1.Close();
						oleCmd.CommandText = sqlQuery;

						Restore.UIControls.Manager.WriteLog("QUERY 8 - " + oleCmd.CommandText);

						if (oleCmd.Connection.State != System.Data.ConnectionState.Open)
							oleCmd.Connection.Open();
						oleRd1 = oleCmd.ExecuteReader();
					}
					// When no row is found here, the base fields keep their initial values.
					if (oleRd1.Read())
					{
						baseLPathID = 0;
						baseID = oleRd1.GetInt32(oleRd1.GetOrdinal("ID"));
						if ((oleRd1.GetValue(oleRd1.GetOrdinal("Filename")) == System.DBNull.Value))
							baseLPathID = oleRd1.GetInt32(oleRd1.GetOrdinal("LongpathID"));
						else
							baseName = oleRd1.GetString(oleRd1.GetOrdinal("Filename"));
						baseExt = oleRd1.GetString(oleRd1.GetOrdinal("Extension"));
						baseSnID = oleRd1.GetInt32(oleRd1.GetOrdinal("SetNameID"));
						baseDateStamp = oleRd1.GetDateTime(oleRd1.GetOrdinal("DateStamp"));
						baseAttrib = GarleVikUI.DecryptString(oleRd1.GetString(oleRd1.GetOrdinal("Attributes")));
						if (oleRd1.GetValue(oleRd1.GetOrdinal("StoreMethod")) == System.DBNull.Value)
							baseStoreMethod = 0;
						else
							baseStoreMethod = oleRd1.GetInt32(oleRd1.GetOrdinal("StoreMethod"));
						if ((baseStoreMethod == 0))
							storeName = oleRd1.GetString(oleRd1.GetOrdinal("Filename")) + "." + extension;
						else
							storeName = oleRd1.GetString(oleRd1.GetOrdinal("StoreName"));
						if ((oleRd1.GetValue(oleRd1.GetOrdinal("EncryptMethod")) == System.DBNull.Value))
							baseEncryptMethod = 0;
						else
							baseEncryptMethod = oleRd1.GetInt32(oleRd1.GetOrdinal("EncryptMethod"));
						if ((oleRd1.GetValue(oleRd1.GetOrdinal("SubFolder")) == System.DBNull.Value))
							baseSubfolder = "";
						else
							baseSubfolder = oleRd1.GetString(oleRd1.GetOrdinal("SubFolder"));
						if (oleRd1["OrigSize"] == null || oleRd1["OrigSize"] == System.DBNull.Value)
							baseOrigSize = 0.0;
						else
							baseOrigSize = Convert.ToDouble(oleRd1["OrigSize"]);
						if (oleRd1["PrepSize"] == null || oleRd1["PrepSize"] == System.DBNull.Value)
							basePrepSize = 0.0;
						else
							basePrepSize = Convert.ToDouble(oleRd1["PrepSize"]);
						// The found row's Patch column decides whether a base patch path is looked
						// up. With no row, patch stays 0 and the Patch query is skipped.
						if (oleRd1.GetValue(oleRd1.GetOrdinal("Patch")) == System.DBNull.Value)
							patch = 0;
						else
							patch = oleRd1.GetInt32(oleRd1.GetOrdinal("Patch"));
					}
					oleRd1.Close();
					if (patch == 1)
					{
						string nameNow;
						if (cRestCopy.FileName.Length > 255)
							nameNow = cRestCopy.FileName.Substring(0, 250);
						else
							nameNow = cRestCopy.FileName;

						sqlQuery = "SELECT * FROM Patch WHERE FileName = '" + nameNow.Replace("'", "''") + "' AND SetNameID = " + snID + " AND PatchStatus = 0";
						oleCmd.CommandText = sqlQuery;

						Restore.UIControls.Manager.WriteLog("QUERY 9 - " + oleCmd.CommandText);

						if (oleCmd.Connection.State != System.Data.ConnectionState.Open)
							oleCmd.Connection.Open();

						System.Data.OleDb.OleDbDataReader oleRd = oleCmd.ExecuteReader();
						if ((oleRd.HasRows))
						{
							while (oleRd.Read())
							{
								if ((baseID == oleRd.GetInt32(oleRd.GetOrdinal("CatalogID"))))
								{
									// This loop has no break, so when several Patch rows carry
									// baseID, the last one read sets dependPath.
									dependPath = GarleVikUI.AppendBS(getPatchRefPath()) + oleRd.GetString(oleRd.GetOrdinal("BasePatchName"));
								}
							}
						}
						oleRd.Close();
					}
				}
				string domainName;
				if ((plugIn == "Active Directory"))
				{
					domainName = System.Environment.MachineName;
					GarleVikUI.hasActDir(domainName);
				}
                else if ((plugIn == "SQL Server"))
                {
                    // For SQL Server, the set's SetNames row supplies the instance name, and the
                    // user and password through DecryptString. A null column gives an empty
                    // string, and with no row all three stay empty.
                    System.Data.OleDb.OleDbDataReader dr;

                    //fill data request
                    sqlQuery = "SELECT * FROM SetNames WHERE ID = " + snID;
                    oleCmd.CommandText = sqlQuery;

                    Restore.UIControls.Manager.WriteLog("QUERY 10 - " + oleCmd.CommandText);

                    if (oleCmd.Connection.State != System.Data.ConnectionState.Open)
                        oleCmd.Connection.Open();

                    dr = oleCmd.ExecuteReader();
                    if ((dr.HasRows))
					{
						if (dr.Read())
						{
							//SQLInstance
							if ((dr.GetValue(dr.GetOrdinal("SQLInstance")) == System.DBNull.Value))
								SQLInstance = "";
							else
								SQLInstance = dr.GetString(dr.GetOrdinal("SQLInstance"));
							///'get user
							if ((dr.GetValue(dr.GetOrdinal("SQLUser")) == System.DBNull.Value))
								SQLUser = "";
							else
								SQLUser = GarleVikUI.DecryptString(dr.GetString(dr.GetOrdinal("SQLUser")));
							//'get password
							if ((dr.GetValue(dr.GetOrdinal("SQLPass")) == System.DBNull.Value))
								SQLPass = "";
							else
								SQLPass = GarleVikUI.DecryptString(dr.GetString(dr.GetOrdinal("SQLPass")));
						}
					}
					dr.Close();
					// Only the instance and the user are written to the log.
					Restore.UIControls.Manager.WriteLog("SQLInstance - " + SQLInstance);
					Restore.UIControls.Manager.WriteLog("SQLUser - " + SQLUser.ToString());
				}

				// BasePatchName receives the path found in the Patch table, or null when no
				// matching Patch row was read.
				myRestore = new Restore.UIControls.cRestore(rcdID, fileName, extension, subfolder, snID, dateStamp, fileAttrib, fileName, storeMethod, storeLoc, encryptMethod, plugIn, fullPath, origSize, prepSize, patchType, basePath, patchExists, basePatchName, pathID);
				myRestore.SQLInstance = SQLInstance;
				myRestore.SQLUser = SQLUser;
				myRestore.SQLPass = SQLPass;

				// PatchType 2 and dependent-folder entries get the whole base row, including
				// baseExists. PatchType 1 gets only the baseExists result of its Patch lookup.
				if ((patchType == 2 || bHasDepFolder))
                    myRestore.AddBaseInfo(baseID, baseName, baseExt, baseSubfolder, baseSnID, baseDateStamp, baseAttrib, baseName, baseStoreMethod, storeName, baseEncryptMethod, baseOrigSize, basePrepSize, baseExists);
                
				else if ((patchType == 1))
                    myRestore.bBaseExists = baseExists;

                if ((bHasDepFolder))
				{
                    myRestore.HasDependentFile = true;
                    myRestore.DependentFolder = depFolder;
                }

				if (!(plugIn == "SQL Server")  && plugIn == "Active Directory")
				{
					domainName = System.Environment.MachineName;
				}
                
				// Set to 1 once every lookup ran without an exception, even when no base or patch
				// row was found.
				myRestore.HasFullInformation = 1;
			}
			catch (Exception e)
			{
				Restore.UIControls.Manager.WriteLog("Error in PopulateRestore(cRestore) - " + e.Message);
				myRestore = new Restore.UIControls.cRestore();
				myRestore.HasFullInformation = 2;
			}
			return myRestore;
		}


		/// <summary>
		/// Reads the saved transfer server settings and passes them, together with the local
		/// transfer path and reference paths, to GarleVikUI.FTPParameters. Errors are only logged.
		/// </summary>
		private void process_Million_Data(object sender, EventArgs e)
		{
			try
			{
				Restore.UIControls.Manager.WriteLog("CALLING process_Million_Data((ctrl))...");

				string ftpLogin , ftpPassword , serverIP, portNumber, authType, patchPath, refPath;
				bool localTransfer = true;
				string localTransferPath = "";
				string csBackupPath="";
				// The return value decides localTransfer and is passed on unchanged. localTransferPath is
				// filled through ref.
				localTransfer = GetLocalBackupPath(ref localTransferPath, "LocalTransfer");

                // csBackupPath is filled here but is not passed on in this method.
                GetLocalBackupPath(ref csBackupPath, "CS");

				// The columns are read by position 0 to 4 below, so this column order must match
				// those GetString indexes.
				string sReqFrmData = "SELECT FTPLogin, FTPPassword, ServerURL, FTPPort, Authentication FROM Preferences";

				Restore.UIControls.Manager.WriteLog("QUERY - " + sReqFrmData);

				// Only MDB and MSSQL are handled. For any other DBType nothing is read and
				// FTPParameters is not called.
				if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MDB)
				{
					System.Data.OleDb.OleDbCommand oSQL_Command = new System.Data.OleDb.OleDbCommand();
					try
					{
						//'Create a SQL_Command oblect and set it to work on our connection
						//'and set the SQL SELECT statement as the SQL statement.
						if ((oleDB == null))
							InitiateConnection();
						// InitiateConnection runs when oleDB is null or not open; the command then
						// uses whatever oleDB refers to afterwards.
						if ((oleDB.State != System.Data.ConnectionState.Open))
							InitiateConnection();
						oSQL_Command.Connection = oleDB;
						oSQL_Command.CommandText = sReqFrmData;

						//'Create an OleDataReader object and fill the data from the SQL command.
						System.Data.OleDb.OleDbDataReader dr = oSQL_Command.ExecuteReader();


						// Only the first Preferences row is used, and with no row FTPParameters is
						// not called. The port is passed as read, while the other four columns go
						// through DecryptString. A null column makes GetString throw, which the
						// catch below logs.
						if ( dr.Read() )
						{
							//'Login name
							ftpLogin = GarleVikUI.DecryptString(dr.GetString(0));
							ftpPassword = GarleVikUI.DecryptString(dr.GetString(1));
							serverIP = GarleVikUI.DecryptString(dr.GetString(2));
							portNumber = dr.GetString(3);
							authType = GarleVikUI.DecryptString(dr.GetString(4));
							patchPath = getPatchRefPath();
							refPath = getRefPath();

							GarleVikUI.FTPParameters(ftpLogin, ftpPassword, serverIP, portNumber, authType, refPath, patchPath, localTransfer, localTransferPath);
						}
						// The shared connection is closed after a successful read, so the next
						// caller's open-state check reopens it.
						oleDB.Close();
					}
					catch (Exception ex)
					{
						// The error is logged under the GarleVikUI_RestoreStarted() text and oleDB
						// is disposed. A disposed connection is not open, so the next run of this
						// method goes through InitiateConnection.
						Restore.UIControls.Manager.WriteLog("Error in GarleVikUI_RestoreStarted() - " + ex.Message);
						oleDB.Dispose();
						oSQL_Command = null;
					}
				}

				else if (Restore.UIControls.Manager.DBType == Restore.UIControls.Manager.eDataBaseType.MSSQL)
				{
					System.Data.SqlClient.SqlCommand oSQL_Command = new System.Data.SqlClient.SqlCommand();
					try
					{
						//'Create a SQL_Command oblect and set it to work on our connection
						//'and set the SQL SELECT statement as the SQL statement.
						if ((sqlConn == null))
							InitiateConnection();
						if ((sqlConn.State != System.Data.ConnectionState.Open))
							InitiateConnection();
						oSQL_Command.Connection = sqlConn;
						oSQL_Command.CommandText = sReqFrmData;

						//'Create an OleDataReader object and fill the data from the SQL command.
						System.Data.SqlClient.SqlDataReader dr = oSQL_Command.ExecuteReader();


						// Same read as the MDB branch, but over the SqlClient connection sqlConn.
						if ( dr.Read() )
						{
							//'Login name
							ftpLogin = GarleVikUI.DecryptString(dr.GetString(0));
							ftpPassword = GarleVikUI.DecryptString(dr.GetString(1));
							serverIP = GarleVikUI.DecryptString(dr.GetString(2));
							portNumber = dr.GetString(3);
							authType = GarleVikUI.DecryptString(dr.GetString(4));
							patchPath = getPatchRefPath();
							refPath = getRefPath();

							GarleVikUI.FTPParameters(ftpLogin, ftpPassword, serverIP, portNumber, authType, refPath, patchPath, localTransfer, localTransferPath);
						}
						sqlConn.Close();
					}
					catch (Exception ex)
					{
						Restore.UIControls.Manager.WriteLog("Error in GarleVikUI_RestoreStarted() - " + ex.Message);
						// As in the MDB branch, disposing sqlConn leaves it not open, so the next
						// run calls InitiateConnection.
						sqlConn.Dispose();
						oSQL_Command = null;
					}
				}
			}
			catch (Exception ex)
			{
				// Errors outside the two database branches, such as from GetLocalBackupPath, end
				// here and are only logged.
				Restore.UIControls.Manager.WriteLog("Error(process_Million_Data) - " + ex.Message);
			}
		}

		#endregion
	}
}
