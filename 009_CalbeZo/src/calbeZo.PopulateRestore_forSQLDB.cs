/*
 * Builds a fully populated restore object for one catalog entry by querying the backup catalog
 * database through the form's SQL connection. It copies the incoming object's fields and then
 * branches on the patch type. Type 1 finds the entry's own Patch row. Type 2 finds the newest full
 * copy and that copy's Patch row. Other types with a dependent folder find the full copy in that
 * folder. In each case it checks on disk whether the named base patch file exists, and for SQL
 * Server plug-in entries it also reads the set's instance and decrypted credentials. One
 * SqlCommand is reused throughout, its text replaced before each query and its connection opened
 * on demand. The result is a new object with HasFullInformation 1, or an empty one with 2 when an
 * exception reaches the outer handler.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.Data.SqlClient;
using Restore.UIControls;

namespace CalbeZo
{
  public partial class calbeZo : Form
  {
    /// <summary>
    /// Populates Restore object with the full information of the file to be restored
    /// </summary>
    /// <param name="cRestCopy">Restore Object, see Restore.UIControls.cRestore</param>
    /// <returns>Restore object (see Restore.UIControls.cRestore)</returns>
    private Restore.UIControls.cRestore PopulateRestore_forSQLDB(Restore.UIControls.cRestore cRestCopy)
    {
      // Log
      Manager.WriteLog("CALLING PopulateRestore_SQLDB(cRestore)...");

      // Variable initialization
      string filename = null;     // Filename of the file to restore
      string file_extension;       // Extension of the file to restore
      long catalogid;             // Catalog ID of the file to restore
      long setnameid;             // Set Name of the file to restore
      DateTime datestamp;         // Date of the file to restore
      string attrib;              // Attributes of the file to restore
      int storemethod;            // Compression method
      string storename;           // Temporary file name used
      int encryptmethod;          // Encryption method used
      string subfolder;           // File's sub folder
      double origsize;            // Original size of the file
      double prepsize;            // Size of the compressed encrypted file
      long patch_id;               // Patch ID related to the file
      string rcdplugin;           // Plug-in used for backup
      string dependantfolder;     // The sub folder containing the original backup for this file
      string preferredFPath;      // sub folder of the closest full backup to this file
      // Passed through unchanged to the new object; no query below alters it.
      bool patchexists;           // Whether the file's patch exists (cRestCopy.bPatchExists)

      string base_filename = null;   // Name (or long path) of the full copy this file is based on
      string sourcefile = null;      // Name the Patch rows are looked up by (cut to 250 characters)
      long base_setnameid = 0;        // Set Name of the base file
      DateTime base_datestamp = new DateTime();  // Date of the base file
      string base_extension = null;           // Extension of the base file
      string base_attrib = null;      // Attributes of the base file
      int base_storemethod = 0;       // Compression method of the base file
      string base_storename = null;   // Stored file name of the base file
      int base_encryptmethod = 0;     // Encryption method of the base file
      string base_subfolder = null;   // Sub folder of the base file
      double base_origsize = 0;       // Original size of the base file
      double base_prepsize = 0;       // Compressed encrypted size of the base file
      // Stays null unless a Patch row was found; it is the path handed to the constructor, so a
      // type 2 lookup of the base copy's Patch row replaces the value found for the entry itself.
      string basepatchpath = null;    // Path of the base patch file
      string basepatchpath2 = null;   // Path of the dependent parent's base patch file
      string patchname = null;        // Patch name handed to the restore object (none here)
      long base_catalogid = 0;        // Catalog ID of the base file
      // Set by the type 1 lookup, the type 2 lookup or the dependent-folder Patch lookup, and
      // later stored as bBaseExists or passed to AddBaseInfo.
      bool firstbaseexist = false;    // Whether the base patch file exists
      long hasdependent = 0;          // 1 when the file depends on a full copy in another folder
      bool haslongpath = false;       // The file's name is kept in the long-path table (cRestCopy.bPathID)
      // Only a value of 1 triggers the Patch lookup at the end of the dependent-folder branch.
      long parent_patch = 0;          // Patch column of the dependent parent's row
      string short_filename;          // File name without its folder (cRestCopy.File)
      long lpathid = 0;               // Long path ID of the file to restore

      // Assigned either at the end of the try or in its catch, so it always holds an object at the
      // return.
      Restore.UIControls.cRestore restcopy2;

      // These stay empty strings unless the plug-in is "SQL Server" and its SetNames row supplies
      // values.
      string sql_instance_name = "";  // SQL instance used for backup
      string sql_user_name = "";      // SQL user name used for backup
      string sql_password = "";       // SQL password used for backup

      // A single command object is shared by every query below; each step overwrites CommandText
      // before executing.
      SqlCommand sqlCommand = new SqlCommand();

			try
			{
				// sqlConn is a field of the form. Any exception here is swallowed, so a bad
				// connection first shows up at the first query, inside the outer try, and yields
				// the HasFullInformation = 2 result.
				sqlCommand.Connection = sqlConn;
			}
			catch (Exception)
			{
			}

      // Every failure that the inner handlers do not absorb ends in the catch at the bottom.
      try
      {
			  // steal data from the cRestCopy object
			  catalogid = cRestCopy.RcdID;
			  // The incoming object is only read, never modified; from here on its values live in
			  // these locals, apart from File and FileName, which are read again later.
			  haslongpath = cRestCopy.bPathID;
			  filename = cRestCopy.FileName;
			  short_filename = cRestCopy.File;
			  file_extension = cRestCopy.Ext;
			  setnameid = cRestCopy.SNID;
			  datestamp = cRestCopy.DateStamp;
			  attrib = cRestCopy.Attrib;
			  storemethod = cRestCopy.StoreMethod;
			  storename = cRestCopy.StoreName;
			  encryptmethod = cRestCopy.EncryptMethod;
			  subfolder = cRestCopy.SubFolder;
			  origsize = cRestCopy.OrigSize;
			  prepsize = cRestCopy.PrepSize;
			  // patch_id selects the branch below: 1 runs the Patch lookup for the entry itself, 2
			  // runs the full-copy search, and any other value may run the dependent-folder
			  // branch.
			  patch_id = cRestCopy.PatchType;
			  rcdplugin = cRestCopy.PlugIn;
			  dependantfolder = cRestCopy.DependentFolder;
			  preferredFPath = cRestCopy.FullPFolder;
			  patchexists = cRestCopy.bPatchExists;
			  lpathid = cRestCopy.LPathID;

			  Manager.WriteLog("PatchType - " + patch_id.ToString());
			  Manager.WriteLog("FileName - " + cRestCopy.FileName);
			  Manager.WriteLog("File - " + cRestCopy.File);
			  Manager.WriteLog("LPathID - " + cRestCopy.LPathID);

			  // check if Patch, if so, try to get base patch's info
			  if (patch_id == 1)
			  {
				  // Branch for patch type 1. Only the Patch row whose CatalogID equals this
				  // entry's ID decides whether the base patch file exists.
				  if (filename.Length > 255) //filename contains the same sourcefile and we test if it has more than 255 characters
				  {
					  // For names over 255 characters, the name is matched against LongPaths256's
					  // SourceFolder + '\' + SourceFile through the Catalog row, and only the
					  // first qualifying Patch row (Top 1) with PatchStatus 0 comes back.
					  sqlCommand.CommandText = "SELECT Top 1 P.* FROM Patch P " +
										   " LEFT OUTER JOIN [Catalog] C ON C.SetNameID = P.SetNameID AND P.FileName = C.FileName " +
										   " LEFT OUTER JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.LPathID = C.LPathID " +
										   " WHERE (L.SourceFolder + '\\' + L.SourceFile) = '" + filename.Replace("'", "''") + "'" +
                       " AND L.SetNameID = " + setnameid + " AND P.PatchStatus = 0";
				  }
				  else
				  {
					  // Single quotes are doubled so the name stays inside the SQL literal, e.g.
					  // it's.txt becomes it''s.txt.
					  sqlCommand.CommandText = "SELECT * FROM Patch WHERE FileName = '" + filename.Replace("'", "''") + //filename contains sourcefile
                       "' AND SetNameID = " + setnameid + " AND PatchStatus = 0";
				  }

				  Manager.WriteLog("QUERY 1 - " + sqlCommand.CommandText);

				  // The connection is opened only when not already open and is never closed in
				  // this method, so later queries reuse it.
				  if (sqlCommand.Connection.State != ConnectionState.Open)
				  {
					  sqlCommand.Connection.Open();
				  }

				  SqlDataReader sqlReader1 = sqlCommand.ExecuteReader();

				  try
				  {
					  Manager.WriteLog("sqlReader1.HasRows - " + sqlReader1.HasRows.ToString());
					  if (sqlReader1.HasRows)
					  {
						  // Rows are read until the one of this catalog entry, which decides
						  // firstbaseexist.
						  while (sqlReader1.Read())
						  {
							  Manager.WriteLog("step 1 - " + catalogid.ToString());
							  long patch_catalogid = 0;
							  // A NULL CatalogID counts as 0, so that row only matches when
							  // catalogid is 0 as well.
							  if ((sqlReader1["CatalogID"] == null) || ((sqlReader1["CatalogID"] == System.DBNull.Value)))
							  {
								  patch_catalogid = 0;
							  }
							  else
							  {
								  // Convert.ToInt32 throws for values beyond the int range; that
								  // exception lands in the catch below.
								  patch_catalogid = Convert.ToInt32(sqlReader1["CatalogID"]);
							  }

							  if (catalogid == patch_catalogid)
							  {
								  Manager.WriteLog("step 2");
                  // The path is the folder from getPatchRefPath, passed through
                  // GarleVikUI.AppendBS, followed by the row's BasePatchName.
                  basepatchpath = GarleVikUI.AppendBS(this.getPatchRefPath()) + sqlReader1.GetString(sqlReader1.GetOrdinal("BasePatchName"));
								  Manager.WriteLog("step 3 - " + basepatchpath);
								  if (System.IO.File.Exists(basepatchpath))
								  {
									  firstbaseexist = true;
								  }
								  else
								  {
									  firstbaseexist = false;
								  }
								  // The first matching row ends the scan; later rows are not
								  // looked at.
								  break;
							  }
							  else
							  {
								  // A non-matching row resets the flag, so when no row matches the
								  // result is false.
								  firstbaseexist = false;
							  }
						  }
					  }
					  else
					  {
						  firstbaseexist = false;
					  }
					  Manager.WriteLog("BaseExists - " + firstbaseexist.ToString() + "(" + basepatchpath + ")");
					  sqlReader1.Close();
				  }
				  catch (Exception excp)
				  {
					  // On failure the reader is closed and the error only logged; firstbaseexist
					  // keeps whatever value it had reached.
					  sqlReader1.Close();
					  Manager.WriteLog("Excp(1) - " + excp.Message);
				  }



			  }

			  // Branch for patch type 2. It finds the newest full copy with Patch = 1; because
			  // rows are ordered by DateStamp DESC, the first row read is the most recent.
			  if (patch_id == 2)
			  {
				  Manager.WriteLog("FullPFolder - " + preferredFPath.ToString());

				  SqlDataReader sqlReader1 = null;

				  try
				  {
						// With a preferred folder the SubFolder is matched with LIKE, so % or _ in
						// the folder name act as wildcards. Without one, the search takes rows
						// whose ID is smaller than this entry's catalogid.
						if (preferredFPath != "")
						{

						  // When lpathid is positive the match uses the short name cRestCopy.File
						  // instead of filename.
						  if (lpathid > 0)
						  {
							  sqlCommand.CommandText = "SELECT * FROM FullCatalog " +
								" WHERE [Filename] = '" + cRestCopy.File.Replace("'","''") + "'" +
								" AND SetNameID = " + setnameid + " AND SubFolder LIKE '" + preferredFPath.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";

						  }
						  else
						  {
							  sqlCommand.CommandText = "SELECT * FROM FullCatalog " +
										" WHERE [Filename] = '" + filename.Replace("'","''") + "'" +
										" AND SetNameID = " + setnameid + " AND SubFolder LIKE '" + preferredFPath.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC";

						  }
					  }
					  else
					  {

						  if (lpathid > 0)
						  {
							  sqlCommand.CommandText = "SELECT * FROM FullCatalog " +
								" WHERE [Filename] = '" + cRestCopy.File.Replace("'","''") + "'" +
								" AND SetNameID = " + setnameid + " AND ID < " + catalogid + " AND Patch = 1 ORDER BY DateStamp DESC";
						  }
						  else
						  {
							  sqlCommand.CommandText = "SELECT * FROM FullCatalog " +
								" WHERE [Filename] = '" + filename.Replace("'","''") + "'" +
								" AND SetNameID = " + setnameid + " AND ID < " + catalogid + " AND Patch = 1 ORDER BY DateStamp DESC";
						  }
					  }

					  Manager.WriteLog("QUERY 2 - " + sqlCommand.CommandText);

					  if (sqlCommand.Connection.State != ConnectionState.Open)
					  {
						  sqlCommand.Connection.Open();
					  }

					  sqlReader1 = sqlCommand.ExecuteReader();

					  try
					  {
						  // The retry runs only when the first query returned nothing; otherwise
						  // the open reader is used as is below.
						  if (!sqlReader1.HasRows)
						  {

							  Manager.WriteLog("sqlReader1.HasRows(1) - " + sqlReader1.HasRows.ToString());
							  // The retry keys on LPathID instead of Filename when lpathid
							  // is positive.
							  if (preferredFPath != "")
							  {
								  string testPath;
								  // The retry compares SubFolder for equality with
								  // FirstSlash(preferredFPath) instead of using LIKE on the raw
								  // folder.
								  testPath = FirstSlash(preferredFPath);

								  if (lpathid > 0)
								  {
									  sqlCommand.CommandText = "SELECT * FROM FullCatalog" +
										  " WHERE LPathID = " + lpathid + " AND SetNameID = " + setnameid + " AND SubFolder = '" + testPath.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC"; //We need to narrow down the search for cases where we have different paths
								  }
								  else
								  {
									  sqlCommand.CommandText = "SELECT * FROM FullCatalog" +
									  " WHERE [Filename] = '" + filename.Replace("'", "''") + "' AND SetNameID = " + setnameid + " AND SubFolder = '" + testPath.Replace("'", "''") + "' AND Patch = 1 ORDER BY DateStamp DESC"; //We need to narrow down the search for cases where we have different paths
								  }

							  }
							  else
							  {

								  if (lpathid > 0)
								  {
									  sqlCommand.CommandText = "SELECT * FROM FullCatalog" +
											" WHERE LPathID = " + lpathid + " AND SetNameID = " + setnameid + " AND ID < " + catalogid + " AND Patch = 1 ORDER BY DateStamp DESC";
								  }
								  else
								  {
									  sqlCommand.CommandText = "SELECT * FROM FullCatalog" +
											" WHERE [Filename] = '" + filename.Replace("'", "''") + "' AND SetNameID = " + setnameid + " AND ID < " + catalogid + " AND Patch = 1 ORDER BY DateStamp DESC";
								  }

							  }
							  // The old reader must be closed before the command executes again,
							  // because a SqlConnection without MARS allows only one open reader.
							  sqlReader1.Close();
							  Manager.WriteLog("QUERY 3 - " + sqlCommand.CommandText);

							  if (sqlCommand.Connection.State != ConnectionState.Open)
							  {
								  sqlCommand.Connection.Open();
							  }

							  sqlReader1 = sqlCommand.ExecuteReader();
						  }
					  }
					  catch (Exception excp)
					  {
						  // The reader is left closed. Reading it in the block below then fails
						  // into that block's catch, so base fields keep their defaults.
						  sqlReader1.Close();
						  Manager.WriteLog("Excp - " + excp.Message);
					  }

				  }
				  catch (Exception excp)
				  {
					  sqlReader1.Close();
					  Manager.WriteLog("Excp - " + excp.Message);
				  }



				  try
				  {
					  // When a full copy was found, its newest row supplies every base_ field.
					  // When none was found, the else part falls back to the entry's own Patch
					  // row.
					  if (sqlReader1.HasRows)
					  {
						  Manager.WriteLog("sqlReader1.HasRows(2) - " + sqlReader1.HasRows.ToString());
						  //everything is holding strings
						  if (sqlReader1.Read())
						  {
							  long base_lpathid = 0;

							  try
							  {
								  // A NULL ID becomes 0.
								  if ((sqlReader1["ID"] == null) || ((sqlReader1["ID"] == System.DBNull.Value))) //Empty
								  {
									  base_catalogid = 0;
								  }
								  else //Has Value
								  {
									  base_catalogid = Convert.ToInt32(sqlReader1["ID"]);
								  }

								  Manager.WriteLog("step 1.1");

								  // A NULL Filename means the name lives in LongPaths. LPathID is
								  // read again below in every case, so base_lpathid always follows
								  // the row's LPathID.
								  if ((sqlReader1.GetValue(sqlReader1.GetOrdinal("Filename")) == System.DBNull.Value)) //Empty
								  {
									  if ((sqlReader1["LPathID"] == null) || ((sqlReader1["LPathID"] == System.DBNull.Value))) //Empty
									  {
										  base_lpathid = 0;
									  }
									  else //Has Value
									  {
										  base_lpathid = Convert.ToInt32(sqlReader1["LPathID"]);
									  }
								  }
								  else
								  {
									  base_filename = sqlReader1.GetString(sqlReader1.GetOrdinal("Filename"));
								  }

								  if ((sqlReader1["LPathID"] == null) || ((sqlReader1["LPathID"] == System.DBNull.Value))) //Empty
								  {
									  base_lpathid = 0;
								  }
								  else //Has Value
								  {
									  base_lpathid = Convert.ToInt32(sqlReader1["LPathID"]);
								  }
							  }
							  catch (Exception excp)
							  {
								  // Only logged; reading continues with the values set so far.
								  Manager.WriteLog("Excp - " + excp.Message);
							  }


							  // Extension, SetNameID, DateStamp and Attributes are read without
							  // NULL checks. A NULL there throws into the catch that closes
							  // sqlReader1. Attributes are stored decrypted through
							  // GarleVikUI.DecryptString.
							  base_extension = sqlReader1.GetString(sqlReader1.GetOrdinal("Extension"));
							  base_setnameid = sqlReader1.GetInt32(sqlReader1.GetOrdinal("SetNameID"));
							  base_datestamp = sqlReader1.GetDateTime(sqlReader1.GetOrdinal("DateStamp"));
							  base_attrib = GarleVikUI.DecryptString(sqlReader1.GetString(sqlReader1.GetOrdinal("Attributes")));

							  if ((sqlReader1["StoreMethod"] == null) || ((sqlReader1["StoreMethod"] == System.DBNull.Value)))
							  {
								  base_storemethod = 0;
							  }
							  else
							  {
								  base_storemethod = Convert.ToInt32(sqlReader1["StoreMethod"]);
							  }

							  if ((sqlReader1["EncryptMethod"] == null) || ((sqlReader1["EncryptMethod"] == System.DBNull.Value)))
							  {
								  base_encryptmethod = 0;
							  }
							  else
							  {
								  base_encryptmethod = Convert.ToInt32(sqlReader1["EncryptMethod"]);
							  }

							  if ((sqlReader1["SubFolder"] == null) || ((sqlReader1["SubFolder"] == System.DBNull.Value))) //Empty
							  {
								  base_subfolder = "";
							  }
							  else //Has Value
							  {
								  base_subfolder = Convert.ToString(sqlReader1["SubFolder"]);
							  }

							  // StoreMethod 0 builds the stored name from the Filename column and
							  // the restored file's own extension. For example, Filename "budget"
							  // with file_extension "xls" gives "budget.xls". Any other method
							  // takes the StoreName column.
							  if (base_storemethod == 0)
							  {
								  base_storename = sqlReader1.GetString(sqlReader1.GetOrdinal("Filename")) + "." + file_extension;
							  }
							  else
							  {
								  base_storename = sqlReader1.GetString(sqlReader1.GetOrdinal("StoreName"));
							  }

							  if ((sqlReader1["OrigSize"] == null) || ((sqlReader1["OrigSize"] == System.DBNull.Value))) //Empty
							  {
								  base_origsize = 0;
							  }
							  else //Has Value
							  {
								  base_origsize = Convert.ToDouble(sqlReader1["OrigSize"]);
							  }

							  if ((sqlReader1["PrepSize"] == null) || ((sqlReader1["PrepSize"] == System.DBNull.Value))) //Empty
							  {
								  base_prepsize = 0;
							  }
							  else //Has Value
							  {
								  base_prepsize = Convert.ToDouble(sqlReader1["PrepSize"]);
							  }

							  // Closed before the next queries reuse the command.
							  sqlReader1.Close();

							  Manager.WriteLog("PatchType - " + patch_id.ToString());
							  Manager.WriteLog("FileName - " + cRestCopy.FileName);
							  Manager.WriteLog("File - " + cRestCopy.File);
							  Manager.WriteLog("LPathID - " + cRestCopy.LPathID);

							  // A positive LPathID replaces base_filename with the LongPath column
							  // of the matching LongPaths row. Without such a row, base_filename
							  // keeps the Filename value read above.
							  if (base_lpathid > 0)
							  {
								  sqlCommand.CommandText = "SELECT * FROM LongPaths WHERE PathID = " + base_lpathid;
								  Manager.WriteLog("QUERY 4 - " + sqlCommand.CommandText);

								  if (sqlCommand.Connection.State != ConnectionState.Open)
								  {
									  sqlCommand.Connection.Open();
								  }

								  SqlDataReader sqlReader3 = sqlCommand.ExecuteReader();

								  try
								  {
									  if (sqlReader3.Read())
									  {
										  base_filename = sqlReader3.GetString(sqlReader3.GetOrdinal("LongPath"));
									  }
									  sqlReader3.Close();
								  }
								  catch (Exception)
								  {
									  sqlReader3.Close();
								  }
							  }


							  // The same 255-character split as for the entry's own name, now
							  // applied to the base copy's name.
							  if (base_filename.Length > 255)
							  {
								  sqlCommand.CommandText = "SELECT Top 1 P.* FROM Patch P " +
													   " LEFT OUTER JOIN [Catalog] C ON C.SetNameID = P.SetNameID AND P.FileName = C.FileName " +
													   " LEFT OUTER JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.LPathID = C.LPathID " +
													   " WHERE (L.SourceFolder + '\\' + L.SourceFile) = '" + base_filename.Replace("'", "''") + "'" +
													   " AND L.SetNameID = " + setnameid + " AND P.PatchStatus = 0";
							  }
							  else
							  {
								  sqlCommand.CommandText = "SELECT * FROM Patch WHERE FileName = '" + base_filename.Replace("'", "''") +
													   "' AND SetNameID = " + setnameid + " AND PatchStatus = 0";
							  }
							  Manager.WriteLog("QUERY 5 - " + sqlCommand.CommandText);

							  if (sqlCommand.Connection.State != ConnectionState.Open)
							  {
								  sqlCommand.Connection.Open();
							  }

							  SqlDataReader sqlReader2 = sqlCommand.ExecuteReader();

							  try
							  {
								  if (sqlReader2.HasRows)
								  {
									  while (sqlReader2.Read())
									  {
										  // Only the Patch row belonging to the chosen full copy
										  // counts. Convert.ToInt32 on a NULL CatalogID throws,
										  // which the catch below absorbs after closing the
										  // reader.
										  if (base_catalogid == Convert.ToInt32(sqlReader2["CatalogID"]))
										  {
											  // This replaces any earlier basepatchpath, so the
											  // constructor receives the base copy's patch path.
											  basepatchpath = GarleVikUI.AppendBS(this.getPatchRefPath()) + sqlReader2.GetString(sqlReader2.GetOrdinal("BasePatchName"));
											  if (System.IO.File.Exists(basepatchpath))
											  {
												  firstbaseexist = true;
											  }
											  else
											  {
												  firstbaseexist = false;
											  }
											  break;
										  }
										  else
										  {
											  firstbaseexist = false;
										  }
									  }
								  }
								  else
								  {
									  firstbaseexist = false;
								  }
								  sqlReader2.Close();

							  }
							  catch (Exception)
							  {
								  sqlReader2.Close();
							  }
						  }
						  else
						  {
							  sqlReader1.Close();
						  }
					  }
					  else
					  {
               // No full copy was found, so the entry's own Patch row is used. Unlike type 1, the
               // first returned row is taken without comparing CatalogID.
               sqlReader1.Close();

              if (filename.Length > 255)
              {
                sqlCommand.CommandText = "SELECT Top 1 P.* FROM Patch P " +
                                  " LEFT OUTER JOIN [Catalog] C ON C.SetNameID = P.SetNameID AND P.FileName = C.FileName " +
                                  " LEFT OUTER JOIN LongPaths256 L ON L.SetNameID = C.SetNameID AND L.LPathID = C.LPathID " +
                                  " WHERE (L.SourceFolder + '\\' + L.SourceFile) = '" + filename.Replace("'", "''") + "'" +
                                  " AND  L.SetNameID = " + setnameid + " AND P.PatchStatus = 0";
              }
              else
              {
                sqlCommand.CommandText = "SELECT * FROM Patch WHERE FileName = '" + filename.Replace("'", "''") +
                                  "' AND SetNameID = " + setnameid + " AND PatchStatus = 0";
              }

              Manager.WriteLog("QUERY 6 - " + sqlCommand.CommandText);

              if (sqlCommand.Connection.State != ConnectionState.Open)
              {
                sqlCommand.Connection.Open();
              }

              SqlDataReader sqlReader2 = sqlCommand.ExecuteReader();

              try
              {
                if (sqlReader2.HasRows)
                {
                  // Only the first row is read; its BasePatchName decides firstbaseexist.
                  if (sqlReader2.Read())
                  {
                    basepatchpath = GarleVikUI.AppendBS(this.getPatchRefPath()) + sqlReader2.GetString(sqlReader2.GetOrdinal("BasePatchName"));

                    if (System.IO.File.Exists(basepatchpath))
                    {
                      firstbaseexist = true;
                    }
                    else
                    {
                      firstbaseexist = false;
                    }
                  }
                  else
                  {
                    firstbaseexist = false;
                  }
                }
                else
                {
                  firstbaseexist = false;
                }
                sqlReader2.Close();
              }
              catch (Exception)
              {
                sqlReader2.Close();
              }
          }
				  }
				  catch (Exception)
				  {
					  // Any failure in reading the full copy or its Patch row ends here. The base
					  // fields keep the values reached so far and are still passed to AddBaseInfo
					  // later.
					  sqlReader1.Close();
				  }
			  }
			  else if ((dependantfolder != "") && (dependantfolder != null) && (dependantfolder != "Full") && (!(dependantfolder == "Full")))
			  {
				  // hasdependent = 1 later causes base info to be added and marks the result as having a
				  // dependent file.
				  hasdependent = 1;
				  // This branch runs only when patch_id is not 2 and the dependent folder is
				  // non-empty and not "Full". haslongpath decides whether rows are matched by
				  // LongPathID or by Filename, and the folder is matched with LIKE.
				  if (haslongpath == true)
				  {
					  sqlCommand.CommandText = "SELECT * FROM FullCatalog" +
									  " WHERE LongPathID = " + lpathid +
									  " AND SetNameID = " + setnameid + " AND SubFolder LIKE '" + dependantfolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
				  }
				  else
				  {
					  sqlCommand.CommandText = "SELECT * FROM FullCatalog" +
									  " WHERE Filename = '" + filename.Replace("'", "''") +
									  "' AND SetNameID = " + setnameid + " AND SubFolder LIKE '" + dependantfolder.Replace("'", "''") + "' ORDER BY DateStamp DESC";
				  }

				  Manager.WriteLog("QUERY 7 - " + sqlCommand.CommandText);

				  if (sqlCommand.Connection.State != ConnectionState.Open)
				  {
					  sqlCommand.Connection.Open();
				  }

				  SqlDataReader sqlReader1 = sqlCommand.ExecuteReader();

				  try
				  {
					  // Without rows, the command text is replaced by a retry that compares
					  // SubFolder for equality with FirstSlash(dependantfolder). With rows, the
					  // text is left unchanged, so the execution below runs the same query again.
					  if (!sqlReader1.HasRows)
					  {
						  string testPath;
						  testPath = FirstSlash(dependantfolder);

						  if (haslongpath == true)
						  {
							  sqlCommand.CommandText = "SELECT * FROM FullCatalog" +
								  " WHERE LongPathID = " + lpathid + " AND SetNameID = " + setnameid + " AND SubFolder = '" + testPath.Replace("'", "''") + "' ORDER BY DateStamp DESC";
						  }
						  else
						  {
							  sqlCommand.CommandText = "SELECT * FROM FullCatalog" +
								" WHERE Filename = '" + filename.Replace("'", "''") + "' AND SetNameID = " + setnameid + " AND SubFolder = '" + testPath.Replace("'", "''") + "' ORDER BY DateStamp DESC";
						  }

						  // The reader is only closed here; the chosen query runs after this
						  // block.
						  sqlReader1.Close();
					  }
					  else
					  {
						  sqlReader1.Close();
					  }
				  }
				  catch (Exception)
				  {
					  sqlReader1.Close();
				  }


				  Manager.WriteLog("QUERY 8 - " + sqlCommand.CommandText);

				  if (sqlCommand.Connection.State != ConnectionState.Open)
				  {
					  sqlCommand.Connection.Open();
				  }

				  // Runs either the retry or the original query, whichever text the block above
				  // left.
				  sqlReader1 = sqlCommand.ExecuteReader();

				  try
				  {
					  // The first row is the newest by DateStamp. With no row, all base_ values
					  // keep their initial defaults.
					  if (sqlReader1.Read())
					  {
						  long base_lpathid = 0;

						  try
						  {
							  if ((sqlReader1["ID"] == null) || ((sqlReader1["ID"] == System.DBNull.Value))) //Empty
							  {
								  base_catalogid = 0;
							  }
							  else //Has Value
							  {
								  base_catalogid = Convert.ToInt32(sqlReader1["ID"]);
							  }

							  Manager.WriteLog("step 1.1");

							  if ((sqlReader1.GetValue(sqlReader1.GetOrdinal("Filename")) == System.DBNull.Value)) //Empty
							  {
								  if ((sqlReader1["LPathID"] == null) || ((sqlReader1["LPathID"] == System.DBNull.Value))) //Empty
								  {
									  base_lpathid = 0;
								  }
								  else //Has Value
								  {
									  base_lpathid = Convert.ToInt32(sqlReader1["LPathID"]);
								  }
							  }
							  else
							  {
								  base_filename = sqlReader1.GetString(sqlReader1.GetOrdinal("Filename"));
							  }

							  if ((sqlReader1["LPathID"] == null) || ((sqlReader1["LPathID"] == System.DBNull.Value))) //Empty
							  {
								  base_lpathid = 0;
							  }
							  else //Has Value
							  {
								  base_lpathid = Convert.ToInt32(sqlReader1["LPathID"]);
							  }
						  }
						  catch (Exception excp)
						  {
							  Manager.WriteLog("Excp - " + excp.Message);
						  }
						  base_extension = sqlReader1.GetString(sqlReader1.GetOrdinal("Extension"));
						  base_setnameid = sqlReader1.GetInt32(sqlReader1.GetOrdinal("SetNameID"));
						  base_datestamp = sqlReader1.GetDateTime(sqlReader1.GetOrdinal("DateStamp"));
						  base_attrib = GarleVikUI.DecryptString(sqlReader1.GetString(sqlReader1.GetOrdinal("Attributes")));

						  if ((sqlReader1["StoreMethod"] == null) || ((sqlReader1["StoreMethod"] == System.DBNull.Value)))
						  {
							  base_storemethod = 0;
						  }
						  else
						  {
							  base_storemethod = Convert.ToInt32(sqlReader1["StoreMethod"]);
						  }

						  if ((sqlReader1["EncryptMethod"] == null) || ((sqlReader1["EncryptMethod"] == System.DBNull.Value)))
						  {
							  base_encryptmethod = 0;
						  }
						  else
						  {
							  base_encryptmethod = Convert.ToInt32(sqlReader1["EncryptMethod"]);
						  }

						  if ((sqlReader1["SubFolder"] == null) || ((sqlReader1["SubFolder"] == System.DBNull.Value))) //Empty
						  {
							  base_subfolder = "";
						  }
						  else //Has Value
						  {
							  base_subfolder = Convert.ToString(sqlReader1["SubFolder"]);
						  }

						  if (base_storemethod == 0)
						  {
							  base_storename = sqlReader1.GetString(sqlReader1.GetOrdinal("Filename")) + "." + file_extension;
						  }
						  else
						  {
							  base_storename = sqlReader1.GetString(sqlReader1.GetOrdinal("StoreName"));
						  }

						  if ((sqlReader1["OrigSize"] == null) || ((sqlReader1["OrigSize"] == System.DBNull.Value))) //Empty
						  {
							  base_origsize = 0;
						  }
						  else //Has Value
						  {
							  base_origsize = Convert.ToDouble(sqlReader1["OrigSize"]);
						  }

						  if ((sqlReader1["PrepSize"] == null) || ((sqlReader1["PrepSize"] == System.DBNull.Value))) //Empty
						  {
							  base_prepsize = 0;
						  }
						  else //Has Value
						  {
							  base_prepsize = Convert.ToDouble(sqlReader1["PrepSize"]);
						  }

						  // The Patch column of the parent row decides whether a Patch lookup
						  // follows; NULL counts as 0.
						  if ((sqlReader1.GetValue(sqlReader1.GetOrdinal("Patch")) == System.DBNull.Value))
						  {
							  parent_patch = 0;
						  }
						  else
						  {
							  parent_patch = sqlReader1.GetInt32(sqlReader1.GetOrdinal("Patch"));
						  }

						  // Names over 255 characters are cut to their first 250. A 300-character
						  // name keeps characters 0 to 249, while a 255-character name is kept
						  // whole.
						  if (base_filename.Length > 255)
						  {
							  sourcefile = base_filename.Substring(0, 250);
						  }
						  else
						  {
							  sourcefile = base_filename;
						  }
					  }

					  sqlReader1.Close();
				  }
				  catch (Exception)
				  {
					  sqlReader1.Close();
				  }

				  // When the parent row is a full copy with Patch = 1, sourcefile is rebuilt from
				  // the entry's own FileName with the same 250-character cut, replacing the value
				  // set from base_filename. The Patch table is then queried by plain equality,
				  // without the LongPaths256 join.
				  if (parent_patch == 1)
				  {
					  if (cRestCopy.FileName.Length > 255)
					  {
						  sourcefile = cRestCopy.FileName.Substring(0, 250);
					  }
					  else
					  {
						  sourcefile = cRestCopy.FileName;
					  }

					  sqlCommand.CommandText = "SELECT * FROM Patch WHERE FileName = '" + sourcefile.Replace("'", "''") +
													  "' AND SetNameID = " + setnameid + " AND PatchStatus = 0";
					  Manager.WriteLog("QUERY 9 - " + sqlCommand.CommandText);

					  if (sqlCommand.Connection.State != ConnectionState.Open)
					  {
						  sqlCommand.Connection.Open();
					  }

					  sqlReader1 = sqlCommand.ExecuteReader();

					  try
					  {
						  if (sqlReader1.HasRows)
						  {
							  // The scan does not stop at a match, so the last row whose CatalogID
							  // equals base_catalogid decides firstbaseexist. If none matches, the
							  // flag keeps its earlier value.
							  while (sqlReader1.Read())
							  {
								  if (base_catalogid == Convert.ToInt32(sqlReader1["CatalogID"]))
								  {
									  // Only the existence result of this path reaches the restore
									  // object; basepatchpath, which the constructor receives, is
									  // left as it was.
									  basepatchpath2 = GarleVikUI.AppendBS(this.getPatchRefPath()) + sqlReader1.GetString(sqlReader1.GetOrdinal("BasePatchName"));
									  firstbaseexist = System.IO.File.Exists(basepatchpath2);

								  }
							  }
						  }
						  sqlReader1.Close();
					  }
					  catch (Exception)
					  {
						  sqlReader1.Close();
					  }
				  }
			  }

			  if (rcdplugin == "Active Directory")
			  {
				  string compname = System.Environment.MachineName;

				  if (GarleVikUI.hasActDir(compname))
				  {

				  }
			  }
			  else if (rcdplugin == "SQL Server")
			  {

				  // The credentials come from the SetNames row of the entry's set.
				  sqlCommand.CommandText = "SELECT * FROM SetNames WHERE ID = " + setnameid;

				  Manager.WriteLog("QUERY 10 - " + sqlCommand.CommandText);

				  if (sqlCommand.Connection.State != ConnectionState.Open)
				  {
					  sqlCommand.Connection.Open();
				  }

				  SqlDataReader sqlReader1 = sqlCommand.ExecuteReader();

				  try
				  {
					  if (sqlReader1.HasRows)
					  {
						  if (sqlReader1.Read())
						  {
							  // SQLInstance is stored as read, while SQLUser and SQLPass go
							  // through GarleVikUI.StringDecrypt; a NULL instance or user becomes
							  // an empty string.
							  if ((sqlReader1.GetValue(sqlReader1.GetOrdinal("SQLInstance"))) == System.DBNull.Value)
							  {
                sql_instance_name = "";
							  }
							  else
							  {
								  sql_instance_name = sqlReader1.GetString(sqlReader1.GetOrdinal("SQLInstance"));
							  }

							  if ((sqlReader1.GetValue(sqlReader1.GetOrdinal("SQLUser"))) == System.DBNull.Value)
							  {
								  sql_user_name = "";
							  }
							  else
							  {
								  sql_user_name = GarleVikUI.StringDecrypt(sqlReader1.GetString(sqlReader1.GetOrdinal("SQLUser")));
							  }

							  if ((sqlReader1.GetValue(sqlReader1.GetOrdinal("SQLUser"))) == System.DBNull.Value)
							  {
								  sql_password = "";
							  }
							  else
							  {
								  sql_password = GarleVikUI.StringDecrypt(sqlReader1.GetString(sqlReader1.GetOrdinal("SQLPass")));
							  }
						  }
					  }
					  // The reader is closed in both paths; a failure leaves the three values
					  // empty.
					  sqlReader1.Close();
				  }
				  catch (Exception)
				  {
					  sqlReader1.Close();
				  }
			  }

			  //Create the Restore object
			  restcopy2 = new Restore.UIControls.cRestore(
                                                                          catalogid,
                                                                          filename,
                                                                          file_extension,
                                                                          subfolder,
                                                                          setnameid,
                                                                          datestamp,
                                                                          attrib,
                                                                          filename,
                                                                          storemethod,
                                                                          storename,
                                                                          encryptmethod,
                                                                          rcdplugin,
                                                                          short_filename,
                                                                          origsize,
                                                                          prepsize,
                                                                          patch_id,
                                                                          patchname,
                                                                          patchexists,
                                                                          basepatchpath, //This was base_path, but is now basepatchpath because might have changed
                                                                          lpathid);

			  // The constructor above receives filename twice, patchname as null, and
			  // basepatchpath, which is null unless a Patch lookup set it. The SQL fields are set
			  // afterwards.
			  restcopy2.SQLInstance = sql_instance_name;
			  restcopy2.SQLUser = sql_user_name;
			  restcopy2.SQLPass = sql_password;

			  // Base information is attached for type 2 and for any entry with a dependent folder,
			  // carrying firstbaseexist. For example, type 1 with no dependent folder sets only
			  // bBaseExists, while type 1 with a dependent folder takes this path instead.
			  if ((patch_id == 2) || (hasdependent == 1))
			  {
				  // base_filename is passed for two parameters, as filename is for the main
				  // object.
				  restcopy2.AddBaseInfo(
                      base_catalogid,
                      base_filename,
                      base_extension,
                      base_subfolder,
                      base_setnameid,
                      base_datestamp,
                      base_attrib,
                      base_filename,
                      base_storemethod,
                      base_storename,
                      base_encryptmethod,
                      base_origsize,
                      base_prepsize,
                      firstbaseexist);
			  }
			  else if (patch_id == 1)
			  {
				  restcopy2.bBaseExists = firstbaseexist;
			  }

			  // Records the folder of the full copy this entry depends on.
			  if (hasdependent == 1)
			  {
				  restcopy2.HasDependentFile = true;
				  restcopy2.DependentFolder = dependantfolder;
			  }

				  // 1 marks a successfully populated object.
				  restcopy2.HasFullInformation = 1;
      }
      catch (Exception excp)
      {
        // On any uncaught failure the message is logged and a blank object is returned with
        // HasFullInformation 2, so callers must check that value rather than expect the incoming
        // data back.
        Manager.WriteLog("Error in PopulateRestore_SQLDB() - " + excp.Message);
        
        restcopy2 = new Restore.UIControls.cRestore();
        restcopy2.HasFullInformation = 2;
      }
      // The returned object is always new; cRestCopy itself is never returned or changed.
      return restcopy2;


    }
    

  }
}
