/*
 * Builds a cRestore description of one catalog file from the current row of a SqlDataReader, and
 * adds base-file details when the entry is a patch. It copies the row's columns, turning nulls
 * into 0 or "", then closes that reader and runs follow-up queries on its own command from
 * getSQLConnection(), opening the connection whenever it is not open. A Patch value of 1 looks up
 * the entry's own base file in the Patch table. A value of 2 first finds the newest matching Patch
 * = 1 catalog entry for the same file, then that entry's base file. Plugin checks follow, and the
 * method returns a populated cRestore, null when an Active Directory restore is refused, or an
 * empty cRestore on any exception.
 */
using cRestore = Restore.UIControls.cRestore;
using Manager = Restore.UIControls.Manager;
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;

namespace CalbeZo
{
public partial class calbeZo : System.Windows.Forms.Form
{
		/// <summary>
		/// The reader must already be positioned on a catalog row. The method closes it, so the
		/// caller cannot read further rows from it afterward.
		/// </summary>
		private cRestore PopulateRestore(SqlDataReader sqlReader)
		{
			Manager.WriteLog("CALLING PopulateRestore(sqlReader)...");

			// # Variables # //

			string FileName = null, Extension, FRStoreName, FRAttributes, FRSubFolder, FRFullPFolder, FRPlugin;
			// PRFileName and the fields prefixed R describe the base catalog entry of a Patch = 2
			// file. They keep these defaults otherwise, and they reach cRestore only through
			// AddBaseInfo in the Patch = 2 case.
			string PRFileName = null, RExtension = null, RAttributes = null, RStoreName = null, RSubFolder = null;
			int StoreMethod, FREncryptM, RStoreMethod = 0, REncryptM = 0;
			long SetID, FRPatch, PRID = 0, RSetID = 0;
			double FROrigSize, FRPrepSize, ROrigSize = 0, RPrepSize = 0;
			DateTime RDateStamp = default(DateTime);

			// Filled from the ID column with GetInt32, so the column must hold a 32-bit int; any
			// other type throws and ends in the catch.
			long FRID;

			string FRBaseReference = null;

			bool MultiPatch = false;

			bool PBaseExists = false;

			string FRPatchReference;

			long PRLongID = 0;

			// Records whether LongPathID was non-null; in Patch = 2 lookups this decides whether
			// base candidates are matched by LongPathID or by Filename.
			bool hasLongPathID = false;
			long FRLongPathID = 0;

			string path, Query, FirstSlashFolder;

			// # End Varibles # //
			
			SqlCommand sqlComm = new SqlCommand();
			// One command and connection are reused for every follow-up query; each query clears
			// and re-adds its parameters before running.
			sqlComm.Connection = getSQLConnection();

			try //Attempts to retrieve the information from the catalog, if it fails, an empty cRestore() is created and the program attempts to continue
			{

				//FRID
				FRID = sqlReader.GetInt32(sqlReader.GetOrdinal("ID"));

				//LongPathID
				if (sqlReader.GetValue(sqlReader.GetOrdinal("LongPathID")) == DBNull.Value)
				{
					hasLongPathID = false;
				}
				else
				{
					hasLongPathID = true;
					FRLongPathID = sqlReader.GetInt32(sqlReader.GetOrdinal("LongPathID"));
				}

				//Name
				FileName = sqlReader.GetString(sqlReader.GetOrdinal("OrigName"));
				// path comes from the File column and goes into cRestore unchanged, while FileName
				// (OrigName) is the name the Patch table is searched by.
				path = sqlReader.GetString(sqlReader.GetOrdinal("File"));

				//Extension
				Extension = sqlReader.GetString(sqlReader.GetOrdinal("Extension"));

				//SetNameID
				SetID = sqlReader.GetInt32(sqlReader.GetOrdinal("SetNameID"));

				//DateStamp
				DateTime SDT = sqlReader.GetDateTime(sqlReader.GetOrdinal("DateStamp"));

				//Attributes
				FRAttributes = this.GarleVikUI.DecryptString(sqlReader.GetString(sqlReader.GetOrdinal("Attributes")));

				//StoreMethod
				if (sqlReader.GetValue(sqlReader.GetOrdinal("StoreMethod")) == DBNull.Value)
				{
					StoreMethod = 0;
				}
				else
				{
					StoreMethod = sqlReader.GetInt32(sqlReader.GetOrdinal("StoreMethod"));
				}

				// With StoreMethod 0, which includes a null column, the stored name is rebuilt
				// from the Filename column plus the extension: Filename "a1" and Extension "dat"
				// give "a1.dat". Any other method reads StoreName as is.
				if (StoreMethod == 0)
				{
					FRStoreName = sqlReader.GetString(sqlReader.GetOrdinal("Filename")) + "." + Extension;
				}
				else
				{
					FRStoreName = sqlReader.GetString(sqlReader.GetOrdinal("StoreName"));
				}

				//EncryptMethod
				if (sqlReader.GetValue(sqlReader.GetOrdinal("EncryptMethod")) == DBNull.Value)
				{
					FREncryptM = 0;
				}
				else
				{
					FREncryptM = sqlReader.GetInt32(sqlReader.GetOrdinal("EncryptMethod"));
				}

				//SubFolder
				if (sqlReader.GetValue(sqlReader.GetOrdinal("SubFolder")) == DBNull.Value)
				{
					// Null text columns become "" rather than null, so the later checks
					// FRFullPFolder != "" and FRPlugin == "..." need no null handling.
					FRSubFolder = "";
				}
				else
				{
					FRSubFolder = sqlReader.GetString(sqlReader.GetOrdinal("SubFolder"));
				}

				//OrigSize
                if (sqlReader["OrigSize"] == null || sqlReader["OrigSize"] == DBNull.Value)
				{
					FROrigSize = 0;
				}
				else
				{
					FROrigSize = System.Convert.ToDouble(sqlReader["OrigSize"]);
				}

				//PrepSize
                if (sqlReader["PrepSize"] == null || sqlReader["PrepSize"] == DBNull.Value)
				{
					FRPrepSize = 0;
				}
				else
				{
					FRPrepSize = System.Convert.ToDouble(sqlReader["PrepSize"]);
				}

				//Patch
				if (sqlReader.GetValue(sqlReader.GetOrdinal("Patch")) == DBNull.Value)
				{
					FRPatch = 0;
				}
				else
				{
					FRPatch = sqlReader.GetInt32(sqlReader.GetOrdinal("Patch"));
				}

				//Plugin
				if (sqlReader.GetValue(sqlReader.GetOrdinal("Plugin")) == DBNull.Value)
				{
					FRPlugin = "";
				}
				else
				{
					FRPlugin = sqlReader.GetString(sqlReader.GetOrdinal("Plugin"));
				}

				//FullPFolder
				if (sqlReader.GetValue(sqlReader.GetOrdinal("FullPFolder")) == DBNull.Value)
				{
					FRFullPFolder = "";
				}
				else
				{
					FRFullPFolder = sqlReader.GetString(sqlReader.GetOrdinal("FullPFolder"));
				}

				// The caller's reader is closed here, once every row value is copied and before
				// this method runs its own queries.
				sqlReader.Close();

				//sets fileexists if patch and patch exists
				if (FRPatch == 1)
				{
					string QueryPName;

					// Names longer than 255 characters are cut to their first 250 for the Patch
					// lookup, so a 300-character name is searched as its first 250 characters. A
					// name of exactly 255 is kept whole.
					if (FileName.Length > 255)
					{
						QueryPName = FileName.Substring(0, 250);
					}
					else
					{
						QueryPName = FileName;
					}
					// Several Patch rows may share a name within a set, so the loop below keeps
					// only the row whose CatalogID equals this entry's ID.
					Query = "SELECT * FROM Patch WHERE FileName = @FileName AND SetNameID = @SetNameID AND PatchStatus = 0";
					sqlComm.Parameters.Clear();
					sqlComm.Parameters.AddWithValue("@FileName", QueryPName);
					sqlComm.Parameters.AddWithValue("@SetNameID", SetID);
					sqlComm.CommandText = Query;

					Manager.WriteLog("QUERY 1 - " + sqlComm.CommandText);

					if (sqlComm.Connection.State != ConnectionState.Open)
					{
						sqlComm.Connection.Open();
					}

					SqlDataReader rreader = sqlComm.ExecuteReader();

					if (rreader.HasRows)
					{
						while (rreader.Read())
						{
							if (FRID == rreader.GetInt32(rreader.GetOrdinal("CatalogID")))
							{
								// FRBaseReference joins the patch reference folder and
								// BasePatchName. PBaseExists records whether that file exists on
								// disk, and the loop stops at the first matching row.
								FRBaseReference = this.GarleVikUI.AppendBS(getPatchRefPath()) + rreader.GetString(rreader.GetOrdinal("BasePatchName"));
								if (File.Exists(FRBaseReference))
								{
									PBaseExists = true;
								}
								else
								{
									PBaseExists = false;
								}
								break;
							}
							else
							{
								// If no row's CatalogID matches, PBaseExists ends false.
								PBaseExists = false;
							}
						}
					}
					else
					{
						PBaseExists = false;
					}

					rreader.Close();
				}

				// Neither value changes after this point, so every cRestore gets MultiPatch false
				// and an empty patch reference.
				MultiPatch = false;
				FRPatchReference = "";

				//sets fileexists if multipatch and multipatch exists
				if (FRPatch == 2)
				{
					// All five parameters are added up front; each query text below uses only some
					// of them.
					sqlComm.Parameters.Clear();
					sqlComm.Parameters.AddWithValue("@LongPathID", FRLongPathID);
					sqlComm.Parameters.AddWithValue("@FileName", FileName);
					sqlComm.Parameters.AddWithValue("@SetNameID", SetID);
					sqlComm.Parameters.AddWithValue("@SubFolder", FRFullPFolder);
					sqlComm.Parameters.AddWithValue("@ID", FRID);

					// With a FullPFolder, the candidates are Patch = 1 entries of the same file
					// and set whose SubFolder matches it as a LIKE pattern. No wildcards are
					// added, so it acts as equality unless the folder contains % or _. Without a
					// FullPFolder, only entries with a lower ID count. ORDER BY DateStamp DESC
					// puts the newest first.
					if (FRFullPFolder != "")
					{
						if (hasLongPathID)
						{
							Query = "SELECT * FROM Catalog WHERE LongPathID = @LongPathID AND SetNameID = @SetNameID AND SubFolder LIKE @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
						}
						else
						{
							Query = "SELECT * FROM Catalog WHERE Filename = @FileName AND SetNameID = @SetNameID AND SubFolder LIKE @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
						}
					}
					else
					{
						if (hasLongPathID)
						{
							Query = "SELECT * FROM Catalog WHERE LongPathID = @LongPathID AND SetNameID = @SetNameID AND ID < @ID AND Patch = 1 ORDER BY DateStamp DESC";
						}
						else
						{
							Query = "SELECT * FROM Catalog WHERE Filename = @FileName AND SetNameID = @SetNameID AND ID < @ID AND Patch = 1 ORDER BY DateStamp DESC";
						}

					}
					sqlComm.CommandText = Query;

					Manager.WriteLog("QUERY 2 - " + sqlComm.CommandText);

					if (sqlComm.Connection.State != ConnectionState.Open)
					{
						sqlComm.Connection.Open();
					}

					SqlDataReader rreader = sqlComm.ExecuteReader();

					// When nothing matched, the query is retried with SubFolder equal to
					// FirstSlash of the folder, or "" if that returns null. Without a FullPFolder,
					// the retry text is the same ID < @ID query as before.
					if (!rreader.HasRows)
					{

						if (FRFullPFolder != "")
						{
							FirstSlashFolder = FirstSlash(FRFullPFolder);
							sqlComm.Parameters["@SubFolder"].Value = FirstSlashFolder ?? "";
							if (hasLongPathID)
							{
								Query = "SELECT * FROM Catalog WHERE LongPathID = @LongPathID AND SetNameID = @SetNameID AND SubFolder = @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
							}
							else
							{
								Query = "SELECT * FROM Catalog WHERE Filename = @FileName AND SetNameID = @SetNameID AND SubFolder = @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
							}
						}
						else
						{
							if (hasLongPathID)
							{
								Query = "SELECT * FROM Catalog WHERE LongPathID = @LongPathID AND SetNameID = @SetNameID AND ID < @ID AND Patch = 1 ORDER BY DateStamp DESC";
							}
							else
							{
								Query = "SELECT * FROM Catalog WHERE Filename = @FileName AND SetNameID = @SetNameID AND ID < @ID AND Patch = 1 ORDER BY DateStamp DESC";
							}
						}

						// The empty reader is closed before a new one is executed on the same
						// command.
						rreader.Close();

						sqlComm.CommandText = Query;

						Manager.WriteLog("QUERY 3 - " + sqlComm.CommandText);

						if (sqlComm.Connection.State != ConnectionState.Open)
						{
							sqlComm.Connection.Open();
						}

						rreader = sqlComm.ExecuteReader();
					}

					if (rreader.HasRows)
					{
						// Only the first row, the newest by DateStamp, is used as the base entry.
						if (rreader.Read())
						{
							PRID = rreader.GetInt32(rreader.GetOrdinal("ID"));

							// A null Filename means the base name is held in LongPaths, so the
							// row's LongpathID is looked up there to get the full name.
							if (rreader.GetValue(rreader.GetOrdinal("Filename")) == DBNull.Value)
							{
                                PRLongID = rreader.GetInt32(rreader.GetOrdinal("LongpathID"));

								Query = "SELECT * FROM LongPaths WHERE PathID = @PathID";

								sqlComm.Parameters.Clear();
								sqlComm.Parameters.AddWithValue("@PathID", PRLongID);
								sqlComm.CommandText = Query;

								Manager.WriteLog("QUERY 4 - " + sqlComm.CommandText);

								if (sqlComm.Connection.State != ConnectionState.Open)
								{
									sqlComm.Connection.Open();
								}

								// Runs through a copy of the command, made after the PathID
								// parameter was set, while rreader is still open.
								SqlDataReader sqlReader2 = sqlComm.Clone().ExecuteReader();

								if (sqlReader2.Read())
								{
									PRFileName = sqlReader2.GetString(sqlReader2.GetOrdinal("LongPath"));
								}

								sqlReader2.Close();

							}
							else
							{
								PRFileName = rreader.GetString(rreader.GetOrdinal("Filename"));
							}

							//Extension
							RExtension = rreader.GetString(rreader.GetOrdinal("Extension"));

							//SetNameID
							RSetID = rreader.GetInt32(rreader.GetOrdinal("SetNameID"));

							//DateStamp
							RDateStamp = rreader.GetDateTime(rreader.GetOrdinal("DateStamp"));

							//Attributes
							RAttributes = this.GarleVikUI.DecryptString(rreader.GetString(rreader.GetOrdinal("Attributes")));

							//StoreMethod
							if (rreader.GetValue(rreader.GetOrdinal("StoreMethod")) == DBNull.Value)
							{
								RStoreMethod = 0;
							}
							else
							{
								RStoreMethod = rreader.GetInt32(rreader.GetOrdinal("StoreMethod"));
							}

							// RStoreName follows the same StoreMethod rule as the main entry,
							// joined with the Extension read from the main row.
							if (RStoreMethod == 0)
							{
								RStoreName = rreader.GetString(rreader.GetOrdinal("Filename")) + "." + Extension;
							}
							else
							{
								RStoreName = rreader.GetString(rreader.GetOrdinal("StoreName"));
							}

							//EncryptMethod
							if (rreader.GetValue(rreader.GetOrdinal("EncryptMethod")) == DBNull.Value)
							{
								REncryptM = 0;
							}
							else
							{
								REncryptM = rreader.GetInt32(rreader.GetOrdinal("EncryptMethod"));
							}

							//SubFolder
							if (rreader.GetValue(rreader.GetOrdinal("SubFolder")) == DBNull.Value)
							{
								RSubFolder = "";
							}
							else
							{
								RSubFolder = rreader.GetString(rreader.GetOrdinal("SubFolder"));
							}

							//OrigSize
							if (rreader["OrigSize"] == null || rreader["OrigSize"] == DBNull.Value)
							{
								ROrigSize = 0;
							}
							else
							{
								ROrigSize = System.Convert.ToDouble(rreader["OrigSize"]);
							}

							//PrepSize
							if (rreader["PrepSize"] == null || rreader["PrepSize"] == DBNull.Value)
							{
								RPrepSize = 0;
							}
							else
							{
								RPrepSize = System.Convert.ToDouble(rreader["PrepSize"]);
							}

							//PBaseExists, sets patches embedded as base
							string QueryPName;

							if (PRFileName.Length > 255)
							{
								QueryPName = PRFileName.Substring(0, 250);
							}
							else
							{
								QueryPName = PRFileName;
							}
							Query = "SELECT * FROM Patch WHERE FileName = @FileName AND SetNameID = @SetNameID AND PatchStatus = 0";
							// rreader is closed before the next query, since every base value has
							// already been copied.
							rreader.Close();
							sqlComm.Parameters.Clear();
							sqlComm.Parameters.AddWithValue("@FileName", QueryPName);
							// The search uses the base entry's name within the current entry's set
							// (SetID). The row kept is the one whose CatalogID is the base entry's
							// ID (PRID).
							sqlComm.Parameters.AddWithValue("@SetNameID", SetID);
							sqlComm.CommandText = Query;

							Manager.WriteLog("QUERY 5 - " + sqlComm.CommandText);

							if (sqlComm.Connection.State != ConnectionState.Open)
							{
								sqlComm.Connection.Open();
							}

							SqlDataReader preader = sqlComm.ExecuteReader();

							if (preader.HasRows)
							{
								while (preader.Read())
								{
									if (PRID == preader.GetInt32(preader.GetOrdinal("CatalogID")))
									{
										FRBaseReference = this.GarleVikUI.AppendBS(getPatchRefPath()) + preader.GetString(preader.GetOrdinal("BasePatchName"));
										if (File.Exists(FRBaseReference))
										{
											PBaseExists = true;
										}
										else
										{
											PBaseExists = false;
										}
										break;
									}
									else
									{
										PBaseExists = false;
									}
								}
							}
							else
							{
								PBaseExists = false;
							}
							preader.Close();
						}
					}
					else
					{
						// When no base catalog entry was found, the Patch table is searched by the
						// entry's own name. Its first returned row supplies the base reference,
						// whatever its CatalogID.
						string QueryPName;

						if (FileName.Length > 255)
						{
							QueryPName = FileName.Substring(0, 250);
						}
						else
						{
							QueryPName = FileName;
						}
						Query = "SELECT * FROM Patch WHERE FileName = @FileName AND SetNameID = @SetNameID AND PatchStatus = 0";
						rreader.Close();
						sqlComm.Parameters.Clear();
						sqlComm.Parameters.AddWithValue("@FileName", QueryPName);
						sqlComm.Parameters.AddWithValue("@SetNameID", SetID);
						sqlComm.CommandText = Query;

						Manager.WriteLog("QUERY 6 - " + sqlComm.CommandText);

						if (sqlComm.Connection.State != ConnectionState.Open)
						{
							sqlComm.Connection.Open();
						}

						SqlDataReader preader = sqlComm.ExecuteReader();

						if (preader.HasRows)
						{
							if (preader.Read())
							{
								FRBaseReference = this.GarleVikUI.AppendBS(getPatchRefPath()) + preader.GetString(preader.GetOrdinal("BasePatchName"));
								if (File.Exists(FRBaseReference))
								{
									PBaseExists = true;
								}
								else
								{
									PBaseExists = false;
								}

							}
							else
							{
								PBaseExists = false;
							}
						}
						else
						{
							PBaseExists = false;
						}

						preader.Close();
					}
					// By this point rreader has already been closed on every path above.
					rreader.Close();
				}

				
				//checks the plugin requirements before restoring
				if (FRPlugin == "Active Directory")
				{
					string QueryPName;

					// Active Directory restores are refused while hasActDir is true for the local
					// machine name. The message is shown and null is returned, so the caller gets
					// no cRestore at all.
					QueryPName = System.Environment.MachineName;
					if (GarleVikUI.hasActDir(QueryPName))
					{
						System.Windows.Forms.MessageBox.Show("Active Directory is Online, please restart the System in Safe Mode: Directory Services Repair Mode to restore Active Directory");
						return null;
					}

				}
				else if (FRPlugin == "SQL Server")
				{
					// Reads the set's SetNames row: SQLInstance as stored, and SQLUser and SQLPass
					// decrypted with DecryptString, with nulls becoming "".
					Query = "SELECT * FROM SetNames WHERE ID = @ID";
					sqlComm.Parameters.Clear();
					sqlComm.Parameters.AddWithValue("@ID", SetID);
					sqlComm.CommandText = Query;

					Manager.WriteLog("QUERY 7 - " + sqlComm.CommandText);

					if (sqlComm.Connection.State != ConnectionState.Open)
					{
						sqlComm.Connection.Open();
					}

					SqlDataReader pinfo = sqlComm.ExecuteReader();
					if (pinfo.HasRows)
					{
						if (pinfo.Read())
						{
							string SQLInstance = "";
							string SQLUser = "";
							string SQLPass = "";

							//SQLInstance
							if (pinfo.GetValue(pinfo.GetOrdinal("SQLInstance")) == DBNull.Value)
							{
								SQLInstance = "";
							}
							else
							{
								SQLInstance = pinfo.GetString(pinfo.GetOrdinal("SQLInstance"));
							}

							//SQLUser
							if (pinfo.GetValue(pinfo.GetOrdinal("SQLUser")) == DBNull.Value)
							{
								SQLUser = "";
							}
							else
							{
								SQLUser = this.GarleVikUI.DecryptString(pinfo.GetString(pinfo.GetOrdinal("SQLUser")));
							}

							//SQLPass
							if (pinfo.GetValue(pinfo.GetOrdinal("SQLPass")) == DBNull.Value)
							{
								SQLPass = "";
							}
							else
							{
								SQLPass = this.GarleVikUI.DecryptString(pinfo.GetString(pinfo.GetOrdinal("SQLPass")));
							}

						}
					}
					pinfo.Close();
				}

				//assembles restore information
				cRestore rest = new cRestore(FRID, FileName, Extension, FRSubFolder, SetID, SDT, FRAttributes, FileName, StoreMethod, FRStoreName, FREncryptM, FRPlugin, path, FROrigSize, FRPrepSize, FRPatch, FRPatchReference, MultiPatch, FRBaseReference, FRLongPathID);

				// Patch = 2 attaches the base entry's details and PBaseExists through AddBaseInfo.
				// Patch = 1 only sets bBaseExists, because its base reference is already among the
				// constructor's arguments. Any other Patch value adds nothing.
				if (FRPatch == 2)
				{
					rest.AddBaseInfo(PRID, PRFileName, RExtension, RSubFolder, RSetID, RDateStamp, RAttributes, PRFileName, RStoreMethod, RStoreName, REncryptM, ROrigSize, RPrepSize, PBaseExists);
				}
				else if (FRPatch == 1)
				{
					rest.bBaseExists = PBaseExists;
				}

				return rest;

			}
			catch (Exception ex)
			{
				// Any exception, such as a missing column, a type mismatch or a failed query, is
				// shown to the user and becomes a default cRestore, so callers must handle an
				// empty result as well as null.
				System.Windows.Forms.MessageBox.Show("Error in retriving file information from the catalog, Error Information: " + ex.Message);
				return new cRestore();
			}
		}

	}


}
