/*
 * Builds a complete restore record for one catalog entry from the SQL catalog database, starting
 * from a partial cRestore. It copies the entry's fields. Then, depending on PatchType and
 * DependentFolder, it queries Patch, FullCatalog, LongPaths and LongPaths256 over the shared
 * sqlConn. These queries find the base catalog row a patch or dependent entry relies on, and check
 * whether its base patch file exists under getPatchRefPath(). For the SQL Server plug-in it also
 * reads the set's instance and decrypted login from SetNames. Every query reuses one SqlCommand,
 * so each step resets parameters and text and opens the connection on demand before its reader.
 */
using System;

namespace CalbeZo
{
	/// <summary>
	/// Summary description for calbeZo.
	/// </summary>
	public partial class calbeZo : System.Windows.Forms.Form
	{
		/// <summary>
		/// Returns a new cRestore and only reads the one passed in. Failures inside a single reader
		/// block are caught there, the reader is closed, and work goes on with the values gathered
		/// so far. So HasFullInformation 1 does not mean every lookup found data. Only an exception
		/// outside those blocks yields the blank record marked 2.
		/// </summary>
		private Restore.UIControls.cRestore PopulateRestore_forSQLDB_h(Restore.UIControls.cRestore cRestCopy)
		{
			Restore.UIControls.Manager.WriteLog("CALLING PopulateRestore_SQLDB(cRestore)...");
			
			// The locals fall into two groups: the restored entry's own fields, copied from
			// cRestCopy, and the Base* fields for the base catalog row found below. The Base*
			// values keep these defaults when no base row is read, and they still reach
			// AddBaseInfo.
			string DependentFolder = null;
			string File = null;
			string Ext = null;
			string SubFolder = null;
			long SNID = 0;
			DateTime DateStamp = new DateTime();
			string Attrib = null;
			int StoreMethod = 0;
			string StoreName = null;
			int EncryptMethod = 0;
			string PlugIn = null;
			double OrigSize = 0;
			double PrepSize = 0;
			// SpecPath is never assigned, so the record is always built with a null SpecPath.
			string SpecPath = null;
			string FullPFolder = null;
			string PathToBase = null;
			string LocalMachineName = null;
			string FileName = null;
			string QueryT = null;
			bool DependentFileExists = false;
			long PatchType = 0;
			long BaseRcdID = 0;
			long BaseLPathID = 0;
			string BaseFileName = null;
			string BaseExt = null;
			long BaseSNID = 0;
			DateTime BaseDateStamp = new DateTime();
			string BaseAttrib = null;
			int BaseStoreMethod = 0;
			string BaseStoreName = null;
			int BaseEncryptMethod = 0;
			string BaseSubFolder = null;
			double BaseOrigSize = 0;
			double BasePrepSize = 0;
			bool bPatchExists = false;
			bool bBaseExists = false;
			string BaseFilePath = null;
			string PatchLookupName = null;
			// The SQL settings start as empty strings rather than null, so the record gets "" when
			// the plug-in is not SQL Server or SetNames has no row.
			string SQLInstance = "";
			string SQLUser = "";
			string SQLPass = "";
			bool HasDependent = false;

			try
			{
				// One command object serves every query below. Parameters stay attached until
				// cleared, so each step clears them before adding its own.
				System.Data.SqlClient.SqlCommand oCmd = new System.Data.SqlClient.SqlCommand();
				System.Data.SqlClient.SqlDataReader oRead;
				System.Data.SqlClient.SqlDataReader oRead2;
				// RcdID is the restored entry's catalog ID. It is matched against Patch.CatalogID
				// for type 1 and serves as the upper bound in ID < RcdID when searching for an
				// earlier base row.
				long RcdID = cRestCopy.RcdID;
				bool bPathID = cRestCopy.bPathID;
				oCmd.Connection = sqlConn;
				FileName = cRestCopy.FileName;
				File = cRestCopy.File;
				Ext = cRestCopy.Ext;
				SNID = cRestCopy.SNID;
				DateStamp = cRestCopy.DateStamp;
				Attrib = cRestCopy.Attrib;
				StoreMethod = cRestCopy.StoreMethod;
				StoreName = cRestCopy.StoreName;
				EncryptMethod = cRestCopy.EncryptMethod;
				SubFolder = cRestCopy.SubFolder;
				OrigSize = cRestCopy.OrigSize;
				PrepSize = cRestCopy.PrepSize;
				PatchType = cRestCopy.PatchType;
				PlugIn = cRestCopy.PlugIn;
				DependentFolder = cRestCopy.DependentFolder;
				FullPFolder = cRestCopy.FullPFolder;
				bPatchExists = cRestCopy.bPatchExists;
				// patchPathID is the entry's LPathID. When it is positive, the type 2 base search
				// passes File instead of FileName as the name, and the fallbacks match on LPathID.
				long patchPathID = cRestCopy.LPathID;

				Restore.UIControls.Manager.WriteLog("PatchType - " + PatchType.ToString());
				Restore.UIControls.Manager.WriteLog("FileName - " + cRestCopy.FileName);
				Restore.UIControls.Manager.WriteLog("File - " + cRestCopy.File);
				Restore.UIControls.Manager.WriteLog("LPathID - " + cRestCopy.LPathID);
				
				// PatchType 1 searches the Patch table by the entry's own name and uses the row
				// whose CatalogID is RcdID to locate the base patch file.
				if (PatchType == 1)
				{
					// Names longer than 255 characters are matched through LongPaths256, whose
					// full name is SourceFolder, a backslash, then SourceFile. For example,
					// C:\Data and a.txt compare as C:\Data\a.txt. Only rows with PatchStatus 0 are
					// considered.
					if (FileName.Length > 255)
					{
						QueryT = "SELECT Top 1 P.* FROM Patch P " + " LEFT OUTER JOIN [Catalog] C ON C.SetNameID = P.SetNameID AND P.FileName = C.FileName " + " LEFT OUTER JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.LPathID = C.LPathID " + " WHERE (L.SourceFolder + '\\' + L.SourceFile) = @FileName AND L.SetNameID = " + SNID + " AND P.PatchStatus = 0";
					}
					else
					{
						QueryT = "SELECT * FROM Patch WHERE FileName = @FileName AND SetNameID = " + SNID + " AND PatchStatus = 0";
					}
					oCmd.Parameters.Clear();
					oCmd.Parameters.AddWithValue("@FileName", FileName);
					oCmd.CommandText = QueryT;
					Restore.UIControls.Manager.WriteLog("QUERY 1 - " + oCmd.CommandText);
					 
					// The connection is shared with the rest of the form. It is opened only when
					// not already open and is not closed in this method.
					if (oCmd.Connection.State != System.Data.ConnectionState.Open)
					{
						oCmd.Connection.Open();
					}

					oRead = oCmd.ExecuteReader();
                    try
                    {
						if (oRead.HasRows)
						{
							// Rows are read until the one whose CatalogID matches; the loop stops
							// there, so that row decides bBaseExists.
							while (oRead.Read())
							{
								if (RcdID == oRead.GetInt32(oRead.GetOrdinal("CatalogID")))
								{
									// PathToBase is kept from the matching row even when the
									// file is missing, and is passed on to the restore record.
									PathToBase = GarleVikUI.AppendBS(getPatchRefPath()) + oRead.GetString(oRead.GetOrdinal("BasePatchName"));
									if (System.IO.File.Exists(PathToBase))
                                    {
										bBaseExists = true;
                                    } else
                                    {
										bBaseExists = false;
									}
									break;
								}
								else
								{
									bBaseExists = false;
								}
							}
						}
						else
						{
							bBaseExists = false;
						}
                        // Closing in both try and catch frees the connection for the next reader,
                        // since one SqlConnection runs one open reader at a time here.
                        oRead.Close();
					}
                    catch (Exception)
                    {
                        oRead.Close();
					}
				}
				// PatchType 2 finds the newest earlier base row in FullCatalog (Patch = 1), then
				// its Patch row and base file. The dependent test below is the else of this if, so
				// an entry of PatchType 1 with a dependent folder runs both the type 1 lookup and
				// the dependent lookup.
				if (PatchType == 2)
				{
					//Retrieve base file information
					if ((FullPFolder != ""))
					{
						// The two texts in each pair are identical. The path ID only decides
						// whether File or FileName is bound as @FileName.
						if ((patchPathID > 0))
						{
							QueryT = "SELECT * FROM FullCatalog  WHERE [Filename] = @FileName AND SetNameID = " + SNID + " AND SubFolder LIKE @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
							oCmd.Parameters.Clear();
							oCmd.Parameters.AddWithValue("@FileName", cRestCopy.File);
							oCmd.Parameters.AddWithValue("@SubFolder", FullPFolder ?? "");
						}
						else
						{
							QueryT = "SELECT * FROM FullCatalog  WHERE [Filename] = @FileName AND SetNameID = " + SNID + " AND SubFolder LIKE @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
							oCmd.Parameters.Clear();
							oCmd.Parameters.AddWithValue("@FileName", FileName);
							oCmd.Parameters.AddWithValue("@SubFolder", FullPFolder ?? "");
						}
					}
					else
					{
						if ((patchPathID > 0))
						{
							QueryT = "SELECT * FROM FullCatalog  WHERE [Filename] = @FileName AND SetNameID = " + SNID + " AND ID < " + RcdID + " AND Patch = 1 ORDER BY DateStamp DESC";
							oCmd.Parameters.Clear();
							oCmd.Parameters.AddWithValue("@FileName", cRestCopy.File);
						}
						else
						{
							QueryT = "SELECT * FROM FullCatalog  WHERE [Filename] = @FileName AND SetNameID = " + SNID + " AND ID < " + RcdID + " AND Patch = 1 ORDER BY DateStamp DESC";
							oCmd.Parameters.Clear();
							oCmd.Parameters.AddWithValue("@FileName", FileName);
						}
					}
					oCmd.CommandText = QueryT;
					Restore.UIControls.Manager.WriteLog("QUERY 2 - " + oCmd.CommandText);
					 
					if (oCmd.Connection.State != System.Data.ConnectionState.Open)
					{
						oCmd.Connection.Open();
					}
					// This reader only probes for rows. If there are rows, QueryT is left
					// unchanged and query 3 runs the same query again to read them. If there are
					// none, QueryT is replaced by a fallback.
					oRead = oCmd.ExecuteReader();
                    try
                    {
						if (!(oRead.HasRows))
						{
							if ((FullPFolder != ""))
							{
								// The fallback compares SubFolder exactly with
								// FirstSlash(FullPFolder) instead of using LIKE on the whole
								// folder. With a positive path ID it matches LPathID rather than a
								// name.
								string sFol = FirstSlash(FullPFolder);
								if ((patchPathID > 0))
								{
									QueryT = "SELECT * FROM FullCatalog WHERE LPathID = " + patchPathID + " AND SetNameID = " + SNID + " AND SubFolder = @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
									oCmd.Parameters.Clear();
									oCmd.Parameters.AddWithValue("@SubFolder", sFol);
								}
								else
								{
									QueryT = "SELECT * FROM FullCatalog WHERE [Filename] = @FileName AND SetNameID = " + SNID + " AND SubFolder = @SubFolder AND Patch = 1 ORDER BY DateStamp DESC";
									oCmd.Parameters.Clear();
									oCmd.Parameters.AddWithValue("@FileName", FileName);
									oCmd.Parameters.AddWithValue("@SubFolder", sFol);
								}
							}
							else
							{
								if ((patchPathID > 0))
								{
									QueryT = "SELECT * FROM FullCatalog WHERE LPathID = " + patchPathID + " AND SetNameID = " + SNID + " AND ID < " + RcdID + " AND Patch = 1 ORDER BY DateStamp DESC";
								}
								else
								{
									QueryT = "SELECT * FROM FullCatalog WHERE [Filename] = @FileName AND SetNameID = " + SNID + " AND ID < " + RcdID + " AND Patch = 1 ORDER BY DateStamp DESC";
									oCmd.Parameters.Clear();
									oCmd.Parameters.AddWithValue("@FileName", FileName);
								}
							}
						}
                        oRead.Close();
					}
                    catch (Exception)
                    {
                        oRead.Close();
					}
					oCmd.CommandText = QueryT;
					Restore.UIControls.Manager.WriteLog("QUERY 3 - " + oCmd.CommandText);
					 
					if (oCmd.Connection.State != System.Data.ConnectionState.Open)
					{
						oCmd.Connection.Open();
					}

					// Only the first row, the newest by DateStamp, is used as the base catalog
					// row.
					oRead = oCmd.ExecuteReader();
                    try
                    {
						if (oRead.HasRows)
						{
							if (oRead.Read())
							{
								BaseLPathID = 0;
								BaseRcdID = oRead.GetInt32(oRead.GetOrdinal("ID")); //get fullcatalog.fullcatalogid
								// A null Filename takes the value from LongpathID. The LPathID
								// read right after replaces BaseLPathID in every case, so only
								// LPathID decides whether the LongPaths lookup runs.
								if (oRead.GetValue(oRead.GetOrdinal("Filename")) == DBNull.Value)
                                {
									BaseLPathID = oRead.GetInt32(oRead.GetOrdinal("LongpathID"));
								}
                                else
                                {
                                    BaseFileName = oRead.GetString(oRead.GetOrdinal("Filename"));
                                }
								BaseLPathID = oRead.GetInt32(oRead.GetOrdinal("LPathID"));
								// Extension, SetNameID, DateStamp and Attributes are read without
								// DBNull checks. A NULL there makes GetString or GetInt32 throw,
								// and the catch below ends this branch with the Base* values read
								// so far.
								BaseExt = oRead.GetString(oRead.GetOrdinal("Extension"));
								BaseSNID = oRead.GetInt32(oRead.GetOrdinal("SetNameID"));
								BaseDateStamp = oRead.GetDateTime(oRead.GetOrdinal("DateStamp"));
								BaseAttrib = GarleVikUI.DecryptString(oRead.GetString(oRead.GetOrdinal("Attributes")));

								if (oRead.GetValue(oRead.GetOrdinal("StoreMethod")) == DBNull.Value)
								{
									BaseStoreMethod = 0;
								}
								else
								{
									BaseStoreMethod = oRead.GetInt32(oRead.GetOrdinal("StoreMethod"));
								}

								// StoreMethod 0 (or NULL) builds the stored name from the base
								// Filename plus the restored entry's Ext, not BaseExt. For
								// example, Filename report and Ext docx give report.docx. Any
								// other method takes the StoreName column.
								if (BaseStoreMethod == 0)
								{
									BaseStoreName = oRead.GetString(oRead.GetOrdinal("Filename")) + "." + Ext;
								}
								else
								{
									BaseStoreName = oRead.GetString(oRead.GetOrdinal("StoreName"));
								}
								if (oRead.GetValue(oRead.GetOrdinal("EncryptMethod")) == DBNull.Value)
								{
									BaseEncryptMethod = 0;
								}
								else
								{
									BaseEncryptMethod = oRead.GetInt32(oRead.GetOrdinal("EncryptMethod"));
								}
								if (oRead.GetValue(oRead.GetOrdinal("SubFolder")) == DBNull.Value)
								{
									BaseSubFolder = "";
								}
								else
								{
									BaseSubFolder = oRead.GetString(oRead.GetOrdinal("SubFolder"));
								}
								if ((oRead["OrigSize"] == null) || (oRead["OrigSize"] == DBNull.Value))
								{
									BaseOrigSize = 0;
								}
								else
								{
									BaseOrigSize = Convert.ToDouble(oRead["OrigSize"]);
								}
								if ((oRead["PrepSize"] == null) || (oRead["PrepSize"] == DBNull.Value))
								{
									BasePrepSize = 0;
								}
								else
								{
									BasePrepSize = Convert.ToDouble(oRead["PrepSize"]);
								}
								// The reader is closed here, before the LongPaths and Patch
								// queries, because they run on the same connection.
								oRead.Close();

								Restore.UIControls.Manager.WriteLog("PatchType - " + PatchType.ToString());
								Restore.UIControls.Manager.WriteLog("FileName - " + cRestCopy.FileName);
								Restore.UIControls.Manager.WriteLog("File - " + cRestCopy.File);
								Restore.UIControls.Manager.WriteLog("LPathID - " + cRestCopy.LPathID);

								// A positive BaseLPathID means the full name is held in LongPaths, and
								// that value replaces BaseFileName.
								if (BaseLPathID > 0)
								{
									oCmd.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + BaseLPathID;
									Restore.UIControls.Manager.WriteLog("QUERY 4 - " + oCmd.CommandText);
									 
									if (oCmd.Connection.State != System.Data.ConnectionState.Open)
									{
										oCmd.Connection.Open();
									}

									oRead2 = oCmd.ExecuteReader();
                                    try
                                    {
										if (oRead2.Read())
										{
											BaseFileName = oRead2.GetString(oRead2.GetOrdinal("LongPath"));
										}
                                        oRead2.Close();
									}
                                    catch (Exception)
                                    {
                                        oRead2.Close();
									}
								}
								// This applies the same long-name rule as the type 1 lookup, but
								// to the base name. If BaseFileName is still null here, the length
								// check throws and the catch further down ends this branch.
								if (BaseFileName.Length > 255)
								{
									QueryT = "SELECT Top 1 P.* FROM Patch P " + " LEFT OUTER JOIN [Catalog] C ON C.SetNameID = P.SetNameID AND P.FileName = C.FileName " + " LEFT OUTER JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.LPathID = C.LPathID " + " WHERE (L.SourceFolder + '\\' + L.SourceFile) = @FileName AND L.SetNameID = " + SNID + " AND P.PatchStatus = 0";
								}
								else
								{
									QueryT = "SELECT * FROM Patch WHERE FileName = @FileName AND SetNameID = " + SNID + " AND PatchStatus = 0";
								}
								oCmd.Parameters.Clear();
								oCmd.Parameters.AddWithValue("@FileName", BaseFileName);

								oCmd.CommandText = QueryT;
								Restore.UIControls.Manager.WriteLog("QUERY 5 - " + oCmd.CommandText);
								 
								if (oCmd.Connection.State != System.Data.ConnectionState.Open)
								{
									oCmd.Connection.Open();
								}

								oRead2 = oCmd.ExecuteReader();
                                try
                                {
									if (oRead2.HasRows)
									{
										while (oRead2.Read())
										{
											// The patch row must point at the base catalog row
											// (BaseRcdID). As in the first loop, the matching row
											// decides bBaseExists.
											if (BaseRcdID == oRead2.GetInt32(oRead2.GetOrdinal("CatalogID")))
											{
												PathToBase = GarleVikUI.AppendBS(getPatchRefPath()) + oRead2.GetString(oRead2.GetOrdinal("BasePatchName"));
												if (System.IO.File.Exists(PathToBase))
												{
													bBaseExists = true;
												}
												else
												{
													bBaseExists = false;
												}
												break;
											}
											else
											{
												bBaseExists = false;
											}
										}
									}
									else
									{
										bBaseExists = false;
									}
                                    oRead2.Close();
								}
                                catch (Exception)
                                {
                                    oRead2.Close();
								}
							}
							else
							{
								oRead.Close();
							}
						}
						else
						{
							// When no base catalog row is found, the Patch table is searched by
							// the entry's own name instead. The first PatchStatus 0 row decides
							// bBaseExists without any CatalogID check, and the Base* fields keep
							// their defaults.
							oRead.Close();
							if ((FileName.Length > 255))
							{
								QueryT = "SELECT Top 1 P.* FROM Patch P " + " LEFT OUTER JOIN [Catalog] C ON C.SetNameID = P.SetNameID AND P.FileName = C.FileName " + " LEFT OUTER JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.LPathID = C.LPathID " + " WHERE (L.SourceFolder + '\\' + L.SourceFile) = @FileName AND  L.SetNameID = " + SNID + " AND P.PatchStatus = 0";
							}
							else
							{
								QueryT = "SELECT * FROM Patch WHERE FileName = @FileName AND SetNameID = " + SNID + " AND PatchStatus = 0";
							}
							oCmd.Parameters.Clear();
							oCmd.Parameters.AddWithValue("@FileName", FileName);
							oCmd.CommandText = QueryT;
							Restore.UIControls.Manager.WriteLog("QUERY 6 - " + oCmd.CommandText);
							 
							if (oCmd.Connection.State != System.Data.ConnectionState.Open)
							{
								oCmd.Connection.Open();
							}

							oRead2 = oCmd.ExecuteReader();
                            try
                            {
								if (oRead2.HasRows)
								{
									if (oRead2.Read())
									{
										PathToBase = GarleVikUI.AppendBS(getPatchRefPath()) + oRead2.GetString(oRead2.GetOrdinal("BasePatchName"));
										if (System.IO.File.Exists(PathToBase))
										{
											bBaseExists = true;
                                        }
                                        else
                                        {
											bBaseExists = false;
										}
									}
                                    else
                                    {
										bBaseExists = false;
									}
								}
								else
								{
									bBaseExists = false;
                                }
								oRead2.Close();
							}
                            catch (Exception)
                            {
                                oRead2.Close();
							}
						}
					}
                    catch (Exception)
                    {
                        oRead.Close();
					}
				}
				else if (!(DependentFolder == "" | DependentFolder == null | DependentFolder == "Full"))
				{
					// This is set before any query, so HasDependentFile and AddBaseInfo follow
					// even when no base row is found.
					DependentFileExists = true;
					// bPathID switches the match to the LongPathID column with patchPathID. This
					// is a different column from the LPathID used by the type 2 fallbacks.
					if (bPathID)
					{
						QueryT = "SELECT * FROM FullCatalog WHERE LongPathID = " + patchPathID + " AND SetNameID = " + SNID + " AND SubFolder LIKE @SubFolder ORDER BY DateStamp DESC";
						oCmd.Parameters.Clear();
						oCmd.Parameters.AddWithValue("@SubFolder", DependentFolder);
					}
					else
					{
						QueryT = "SELECT * FROM FullCatalog WHERE Filename = @FileName AND SetNameID = " + SNID + " AND SubFolder LIKE @SubFolder ORDER BY DateStamp DESC";
						oCmd.Parameters.Clear();
						oCmd.Parameters.AddWithValue("@FileName", FileName);
						oCmd.Parameters.AddWithValue("@SubFolder", DependentFolder);
					}

					oCmd.CommandText = QueryT;
					Restore.UIControls.Manager.WriteLog("QUERY 7 - " + oCmd.CommandText);
					 
					if (oCmd.Connection.State != System.Data.ConnectionState.Open)
					{
						oCmd.Connection.Open();
					}

					oRead = oCmd.ExecuteReader();
                    try
                    {
						// As with query 2, this reader is only a probe. With no rows, the fallback
						// compares SubFolder exactly with FirstSlash(FullPFolder), built from
						// FullPFolder rather than DependentFolder.
						if (!(oRead.HasRows))
						{
							string sFol = FirstSlash(FullPFolder);
							if (bPathID)
							{
								QueryT = "SELECT * FROM FullCatalog WHERE LongPathID = " + patchPathID + " AND SetNameID = " + SNID + " AND SubFolder = @SubFolder ORDER BY DateStamp DESC";
								oCmd.Parameters.Clear();
								oCmd.Parameters.AddWithValue("@SubFolder", sFol);
							}
							else
							{
								QueryT = "SELECT * FROM FullCatalog WHERE Filename = @FileName AND SetNameID = " + SNID + " AND SubFolder = @SubFolder ORDER BY DateStamp DESC";
								oCmd.Parameters.Clear();
								oCmd.Parameters.AddWithValue("@FileName", FileName);
								oCmd.Parameters.AddWithValue("@SubFolder", sFol);
							}
						}
						oRead.Close();
					}
                    catch (Exception)
                    {
                        oRead.Close();
					}
					oCmd.CommandText = QueryT;
					Restore.UIControls.Manager.WriteLog("QUERY 8 - " + oCmd.CommandText);
					 
					if (oCmd.Connection.State != System.Data.ConnectionState.Open)
					{
						oCmd.Connection.Open();
					}

					oRead = oCmd.ExecuteReader();
                    try
                    {
						// Only the newest matching row is read. Read returns false on an empty
						// result, so no HasRows check is needed.
						if (oRead.Read())
						{
							BaseLPathID = 0;
							BaseRcdID = oRead.GetInt32(oRead.GetOrdinal("ID")); //get fullcatalog.fullcatalogid
							if (oRead.GetValue(oRead.GetOrdinal("Filename")) == DBNull.Value)
							{
								BaseLPathID = oRead.GetInt32(oRead.GetOrdinal("LongpathID"));
							}
							else
							{
								BaseFileName = oRead.GetString(oRead.GetOrdinal("Filename"));
							}
							BaseLPathID = oRead.GetInt32(oRead.GetOrdinal("LPathID"));
							BaseExt = oRead.GetString(oRead.GetOrdinal("Extension"));
							BaseSNID = oRead.GetInt32(oRead.GetOrdinal("SetNameID"));
							BaseDateStamp = oRead.GetDateTime(oRead.GetOrdinal("DateStamp"));
							BaseAttrib = GarleVikUI.DecryptString(oRead.GetString(oRead.GetOrdinal("Attributes")));
							if (oRead.GetValue(oRead.GetOrdinal("StoreMethod")) == DBNull.Value)
							{
								BaseStoreMethod = 0;
							}
							else
							{
								BaseStoreMethod = oRead.GetInt32(oRead.GetOrdinal("StoreMethod"));
							}
							if (BaseStoreMethod == 0)
							{
								BaseStoreName = oRead.GetString(oRead.GetOrdinal("Filename")) + "." + Ext;
							}
							else
							{
								BaseStoreName = oRead.GetString(oRead.GetOrdinal("StoreName"));
							}
							if (oRead.GetValue(oRead.GetOrdinal("EncryptMethod")) == DBNull.Value)
							{
								BaseEncryptMethod = 0;
							}
							else
							{
								BaseEncryptMethod = oRead.GetInt32(oRead.GetOrdinal("EncryptMethod"));
							}
							if (oRead.GetValue(oRead.GetOrdinal("SubFolder")) == DBNull.Value)
							{
								BaseSubFolder = "";
							}
							else
							{
								BaseSubFolder = oRead.GetString(oRead.GetOrdinal("SubFolder"));
							}
							if ((oRead["OrigSize"] == null) || (oRead["OrigSize"] == DBNull.Value))
							{
								BaseOrigSize = 0;
							}
							else
							{
								BaseOrigSize = Convert.ToDouble(oRead["OrigSize"]);
							}
							if ((oRead["PrepSize"] == null) || (oRead["PrepSize"] == DBNull.Value))
							{
								BasePrepSize = 0;
							}
							else
							{
								BasePrepSize = Convert.ToDouble(oRead["PrepSize"]);
							}
							// HasDependent is true only when the base row's Patch column equals 1.
							// NULL or any other value skips query 9 and leaves bBaseExists as it
							// was: false, unless the type 1 lookup set it.
							if (oRead.GetValue(oRead.GetOrdinal("Patch")) == DBNull.Value)
							{
								HasDependent = false;
							}
							else
							{
								HasDependent = oRead.GetInt32(oRead.GetOrdinal("Patch")) == 1;
							}
							// For example, a 300-character name keeps its first 250 characters,
							// while names of 251 to 255 characters are kept whole.
							if ((BaseFileName.Length > 255))
							{
								PatchLookupName = BaseFileName.Substring(0, 250);
							}
							else
							{
								PatchLookupName = BaseFileName;
							}

							oRead.Close();
						}
						else
						{
							oRead.Close();
						}
					}
                    catch (Exception)
                    {
                        oRead.Close();
					}

					if (HasDependent)
					{
						// PatchLookupName from the base row above is overwritten here, so query 9
						// matches the restored entry's own name, cut at 250 characters when longer
						// than 255.
						if ((cRestCopy.FileName.Length > 255))
						{
							PatchLookupName = cRestCopy.FileName.Substring(0, 250);
						}
						else
						{
							PatchLookupName = cRestCopy.FileName;
						}
						// Unlike the other Patch lookups, this one never joins LongPaths256. Long
						// names are matched only by their first 250 characters.
						QueryT = "SELECT * FROM Patch WHERE FileName = @FileName AND SetNameID = " + SNID + " AND PatchStatus = 0";
						oCmd.Parameters.Clear();
						oCmd.Parameters.AddWithValue("@FileName", PatchLookupName);

						oCmd.CommandText = QueryT;
						Restore.UIControls.Manager.WriteLog("QUERY 9 - " + oCmd.CommandText);
						 
						if (oCmd.Connection.State != System.Data.ConnectionState.Open)
						{
							oCmd.Connection.Open();
						}

						oRead = oCmd.ExecuteReader();
                        try
                        {
							if (oRead.HasRows)
							{
								// All rows are scanned with no break, so if several rows carry the
								// base CatalogID, the last one decides bBaseExists.
								while (oRead.Read())
								{
									if (BaseRcdID == oRead.GetInt32(oRead.GetOrdinal("CatalogID")))
									{
										BaseFilePath = GarleVikUI.AppendBS(getPatchRefPath()) + oRead.GetString(oRead.GetOrdinal("BasePatchName"));
										// The existence result decides bBaseExists, which is passed
										// to AddBaseInfo; BaseFilePath is not put into the record.
										bBaseExists = System.IO.File.Exists(BaseFilePath);
									}
								}
							}
							oRead.Close();
						}
                        catch (Exception)
                        {
                            oRead.Close();
						}
					}
				}
				if (PlugIn == "Active Directory")
				{
					LocalMachineName = System.Environment.MachineName;
					if (GarleVikUI.hasActDir(LocalMachineName))
					{
					}
				}
				else if (PlugIn == "SQL Server")
				{
					// For the SQL Server plug-in, the set's SetNames row supplies the instance and
					// a user and password passed through StringDecrypt. NULL columns become empty
					// strings. The text uses no parameters, so any left on the command go unused.
					QueryT = "SELECT * FROM SetNames WHERE ID = " + SNID;
					oCmd.CommandText = QueryT;
					Restore.UIControls.Manager.WriteLog("QUERY 10 - " + oCmd.CommandText);

					if (oCmd.Connection.State != System.Data.ConnectionState.Open) {
						oCmd.Connection.Open();
					}

					oRead2 = oCmd.ExecuteReader();
					try {
						if (oRead2.HasRows && oRead2.Read()) {
							if (oRead2.GetValue(oRead2.GetOrdinal("SQLInstance")) == DBNull.Value) {
								SQLInstance = "";
							} else {
								SQLInstance = oRead2.GetString(oRead2.GetOrdinal("SQLInstance"));
							}
							if (oRead2.GetValue(oRead2.GetOrdinal("SQLUser")) == DBNull.Value) {
								SQLUser = "";
							} else {
								SQLUser = GarleVikUI.StringDecrypt(oRead2.GetString(oRead2.GetOrdinal("SQLUser")));
							}
							if (oRead2.GetValue(oRead2.GetOrdinal("SQLPass")) == DBNull.Value) {
								SQLPass = "";
							} else {
								SQLPass = GarleVikUI.StringDecrypt(oRead2.GetString(oRead2.GetOrdinal("SQLPass")));
							}
						}

						oRead2.Close();
					} catch (Exception) {
						oRead2.Close();
					}
				}

				// The record is built from the copied entry fields. FileName fills two argument
				// positions. PathToBase is whatever the patch lookups left, or null when no Patch
				// row matched.
				var cRest = new Restore.UIControls.cRestore(RcdID, FileName, Ext, SubFolder, SNID, DateStamp, Attrib, FileName, StoreMethod, StoreName, EncryptMethod, PlugIn, File, OrigSize, PrepSize, PatchType, SpecPath, bPatchExists, PathToBase, patchPathID);
				cRest.SQLInstance = SQLInstance;
				cRest.SQLUser = SQLUser;
				cRest.SQLPass = SQLPass;

				// Base info is attached for patches and for dependents, even when no base row was
				// read; then BaseRcdID is 0 and the names are null.
				if (PatchType == 2 || DependentFileExists)
				{
					cRest.AddBaseInfo(BaseRcdID, BaseFileName, BaseExt, BaseSubFolder, BaseSNID, BaseDateStamp, BaseAttrib, BaseFileName, BaseStoreMethod, BaseStoreName, BaseEncryptMethod, BaseOrigSize, BasePrepSize, bBaseExists);
				}
				else if (PatchType == 1)
				{
					cRest.bBaseExists = bBaseExists;
				}
				if (DependentFileExists)
				{
					cRest.HasDependentFile = true;
					cRest.DependentFolder = DependentFolder;
				}
				if (PlugIn == "SQL Server")
				{
				}
				else if (PlugIn == "Active Directory")
				{
					LocalMachineName = System.Environment.MachineName;
				}
				// 1 marks a finished population. The catch below returns 2 instead.
				cRest.HasFullInformation = 1;
                return cRest;
			}
			catch (Exception ex)
			{
				Restore.UIControls.Manager.WriteLog("Error in PopulateRestore_SQLDB() - " + ex.Message);
                var cRest = new Restore.UIControls.cRestore();
                cRest.HasFullInformation = 2;
                return cRest;
			}
		}
	}
}
