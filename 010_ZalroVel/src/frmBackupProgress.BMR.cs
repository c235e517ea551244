/*
 * Images a disk volume as a bare-metal backup, records the image in the temporary catalog, and
 * writes the summary at the end of a scan. Backup_BMRFiles reads the image settings from the
 * Schedule table and calls update_BMR_Mode for the drive size and, possibly, an Offline switch. It
 * then builds a store name, runs BMRAction, and hands off to Append_Catalog_BMR only when the INI
 * progress reads "100.00%". Append_Catalog_BMR inserts one Catalog_Temp row and pushes the new
 * totals into the shared Counter, preparation, transfer and audit fields. The shared
 * sBackupProgressStatus flag is checked for "CANCEL" at several points, and BMR_Prop and
 * BackupSet_Info carry state between the methods. Scan_Final_Update reprocesses scan failures for
 * non-BMR sets, updates the audit tables and logs the counts.
 */
using System;
using System.IO;
using System.Drawing;
using System.Runtime;
using System.Net.Sockets;
using System.Threading;
using System.Timers;
using System.Data;
using System.Data.OleDb;
using System.Security.Cryptography;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using System.Security;
using System.ServiceProcess;
using System.Xml.Serialization;

using RBSysLibNet82;
using ScanLibrary;
using VelreVel;
using RemoteExchClient;
using VssLibrary;
using rbsBMR;

using GetDirectorySize;
using Delimon.Win32.IO;
using Microsoft.VisualBasic.FileIO;

using System.Net.Mail;
using System.IO.Compression;

namespace ZalroVel
{
	public partial class frmBackupProgress : Form
	{
		//For BMR direct folder backup...

		#region Private Methods - Backup_BMRFiles

		private void Backup_BMRFiles(string sFilename)
		{
			// Every exception in this method is caught and logged, so the caller gets no return
			// value or exception. The result shows only as a catalog row, or its absence, and in
			// the logs.
			try
			{
				log.WriteLog("Calling(Backup_BMRFiles) - " + sFilename, LOG3, SESSION_LOG, "S");

				// The cancel flag is compared in upper case, so "cancel" in any casing stops the
				// backup. It is checked again after the store name is built and after imaging
				// finishes.
				if (sBackupProgressStatus.ToUpper() == "CANCEL")
				{
					UpdateToolStripStatus("Cancelling backup...");
					return;
				}

				try
				{
					// Writes "Ready" to the BMRStatus registry value and reads it back into
					// RKey.BMR_STATUS. A failure here is only logged and the backup carries on.
					SetRegKeyValue(RKey.QUADAVIO_SETTINGS, "BMRStatus", "Ready");
					RKey.BMR_STATUS = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "BMRStatus", "");
				}
				catch (Exception Ex)
				{
					log.WriteLog("Excp - " + Ex.Message, LOG0, DEBUG_LOG, "S");
				}

				log.WriteLog("BBF 1 - " + BackupSet_Info.Next_SubFolder, LOG0, DEBUG_LOG, "S");

				// The destination root is chosen by priority: cloud first, then local mirror, then
				// copy-to-disk. If none of these flags is set, the root stays empty.
				// Append_Catalog_BMR repeats the same choice, so the two must stay in step.
				string sDestnPath = "";
				if (Sch_Prop.bCloudService)
				{
					sDestnPath = Sch_Prop.CloudServices_Path;
				}
				else if (Sch_Prop.bLocalMirror)
				{
					sDestnPath = Sch_Prop.LocalMirror_Path;
				}
				else if (Sch_Prop.bCopy2Disk)
				{
					sDestnPath = Sch_Prop.Copy2Disk_Path;
				}

				log.WriteLog("BBF 2", LOG0, DEBUG_LOG, "S");

				// Turns a name such as "C:.vhd" into the prefix "C_". The same prefix is later put
				// in front of the generated store name.
				string sBMR_Filepath = sFilename.Replace(":.vhd", "_");
				// The image goes into root plus BackupSet_Info.Next_SubFolder. Append_Catalog_BMR
				// rebuilds a path from the same root and subfolder to find the image file.
				string sDestPath = AppendBS(sDestnPath) + BackupSet_Info.Next_SubFolder;

				try
				{
					if (!System.IO.Directory.Exists(sDestPath))
					{
						System.IO.Directory.CreateDirectory(sDestPath);
					}
				}
				catch (Exception Ex)
				{
					log.WriteLog("Excp - " + Ex.Message, LOG0, DEBUG_LOG, "S");
				}

				// This second existence check is the real gate, because a creation failure above
				// is only logged.
				if (!System.IO.Directory.Exists(sDestPath))
				{
					log.WriteLog("Unable to create destination directory - " + sDestPath, LOG0, BACKUP_LOG, "");
					return;
				}

				log.WriteLog("BBF 3", LOG0, DEBUG_LOG, "S");

				DataTable recSet = new DataTable();
				// Only the first row for this set is read. SetNameID is concatenated straight into
				// the SQL text.
				string sSQL = "SELECT ImageType, Partitioning, ImageMode FROM Schedule WHERE SetNameID = " + BackupSet_Info.SetNameID;

				recSet = TeldeLioDAL.get_Data(sSQL, "BMR");
				// When get_Data returns null or no rows, BMR_Prop keeps the values it already had.
				// The defaults "Dynamic", "Online" and "mbr" apply only when a row exists but the
				// column is empty; Convert.ToString turns DBNull into an empty string.
				if ((recSet != null) && (recSet.Rows.Count > 0))
				{
					log.WriteLog("BBF 4", LOG0, DEBUG_LOG, "S");

					if (!string.IsNullOrEmpty(Convert.ToString(recSet.Rows[0]["ImageType"])))
					{
						BMR_Prop.Image_Bkup_Type = Convert.ToString(recSet.Rows[0]["ImageType"]);
					}
					else
					{
						BMR_Prop.Image_Bkup_Type = "Dynamic";
					}

					if (!string.IsNullOrEmpty(Convert.ToString(recSet.Rows[0]["ImageMode"])))
					{
						BMR_Prop.Image_Bkup_Mode = Convert.ToString(recSet.Rows[0]["ImageMode"]);
					}
					else
					{
						BMR_Prop.Image_Bkup_Mode = "Online";
					}

					if (!string.IsNullOrEmpty(Convert.ToString(recSet.Rows[0]["Partitioning"])))
					{
						BMR_Prop.Image_Partitioning = Convert.ToString(recSet.Rows[0]["Partitioning"]);
					}
					else
					{
						BMR_Prop.Image_Partitioning = "mbr";
					}
				}

				log.WriteLog("BMR_Image_Bkup_Mode - " + BMR_Prop.Image_Bkup_Mode, LOG0, DEBUG_LOG, "S");
				// The empty catch also absorbs the exception that Dispose raises when get_Data
				// returned null.
				try
				{
					recSet.Dispose();
				}
				catch (Exception)
				{ }

				log.WriteLog("BBF 5", LOG0, DEBUG_LOG, "S");

				long lDriveSize = 0;
				string sDriveSize = "";

				#region Update & get BMR Mode

				try
				{
					// This must run after Image_Bkup_Mode is loaded, because update_BMR_Mode only
					// acts on "Online". An empty size string leaves lDriveSize at 0, and that 0 is
					// still passed on to the store name and the catalog call.
					sDriveSize = update_BMR_Mode(sFilename);
					log.WriteLog("BBF 6 - " + sDriveSize, LOG0, DEBUG_LOG, "S");

					if (!string.IsNullOrEmpty(sDriveSize))
					{
						lDriveSize = calc_BMR_DriveSize(sDriveSize);
					}
					else
					{
						log.WriteLog("Unable to get disk size.", LOG0, BACKUP_LOG, "");
					}
				}
				catch (Exception Ex)
				{
					log.WriteLog("Excp - " + Ex.Message, LOG0, DEBUG_LOG, "S");
				}

				#endregion

				log.WriteLog("BBF 7 - " + lDriveSize, LOG0, DEBUG_LOG, "S");

				/**********************************************************
				 * 
				 *   BMR Part-1 - Start
				 * 
				 **********************************************************/
				#region Create Storename and update profile

				int iValue = 0;
				string sStoreName = "";

				GenerateStoreName objGen;

				try
				{
					objGen = new GenerateStoreName();
					// The sequence number passed is Counter.Files_Inserted + 1, the position this
					// image will take once it is inserted. An empty result aborts the backup.
					sStoreName = objGen.StoreNameCreate_BMR(AppendBS(sDestPath) + sBMR_Filepath,
						BackupSet_Info.Next_Extension.ToUpper(),
						Counter.Files_Inserted + 1, BackupSet_Info.BackupType, iValue, "BMR", lDriveSize);

					if (string.IsNullOrEmpty(sStoreName))
					{
						log.WriteLog("Unable to create storename.", LOG0, BACKUP_LOG, "");
						return;
					}

					// For "C:.vhd" the final name becomes "C_" followed by the generated name. If
					// the try throws, sStoreName stays empty and the method still goes on.
					sStoreName = sFilename.Replace(":.vhd", "_") + sStoreName;
				}
				catch (Exception Ex)
				{
					log.WriteLog("Excp - " + Ex.Message, LOG0, DEBUG_LOG, "S");
				}

				log.WriteLog("BBF 8 - " + sStoreName, LOG0, DEBUG_LOG, "S");

				// For "C:.vhd" the source volume becomes "C:\". The backup file path is the
				// destination folder plus the store name.
				BMR_Prop.BMR_SourceVolume = sFilename.Replace(".vhd", "\\");
				BMR_Prop.BMR_Bkup_Filepath = AppendBS(sDestPath) + sStoreName;

				BMR_Prop.BMR_Exepath = GetRegKeyValue(RKey.QUADAVIO_SETTINGS, "bmrFilePath", "");
				log.WriteLog("BMR_Exepath - " + BMR_Prop.BMR_Exepath, LOG0, DEBUG_LOG, "S");
				log.WriteLog("BMR_SourceVolume - " + BMR_Prop.BMR_SourceVolume, LOG0, DEBUG_LOG, "S");
				log.WriteLog("BMR_Bkup_Filepath - " + BMR_Prop.BMR_Bkup_Filepath, LOG0, DEBUG_LOG, "S");

				log.WriteLog("BMR_Image_Bkup_Type - " + BMR_Prop.Image_Bkup_Type, LOG0, DEBUG_LOG, "S");
				log.WriteLog("BMR_Image_Bkup_Mode(1) - " + BMR_Prop.Image_Bkup_Mode, LOG0, DEBUG_LOG, "S");
				log.WriteLog("BMR_Image_Partitioning - " + BMR_Prop.Image_Partitioning, LOG0, DEBUG_LOG, "S");

				#endregion

				if (sBackupProgressStatus.ToUpper() == "CANCEL")
				{
					return;
				}

				log.WriteLog("BBF 9 - " + BMR_Prop.BMR_Bkup_Filepath, LOG0, DEBUG_LOG, "S");

				#region Call BMR

				//Call only for backup
				INIFile bmr_ini;

				// Status and Progress are read here before BMRAction starts. The test after
				// imaging uses whatever BMR_INIProgress holds once check_BMR_BackupStatus returns.
				if (System.IO.File.Exists(BMR_Prop.BMR_INIPath))
				{
					bmr_ini = new INIFile(BMR_Prop.BMR_INIPath);

					//0% ~ 100%
					BMR_Prop.BMR_INIStatus = bmr_ini.IniReadValue("BMR", "Status");		//Completed		
					BMR_Prop.BMR_INIProgress = bmr_ini.IniReadValue("BMR", "Progress");	//100.00%
				}
				else
				{
					log.WriteLog("File not exists - " + BMR_Prop.BMR_INIPath, LOG0, BACKUP_LOG, "");
				}

				log.WriteLog("BBF 10", LOG0, DEBUG_LOG, "S");

				BMRAction objBMR = new BMRAction();
				// The return code of BackupProcess is only logged. Success is judged instead by
				// the INI progress and by whether the image file exists.
				string sVal = Convert.ToString(objBMR.BackupProcess(BMR_Prop.BMR_Exepath, BMR_Prop.BMR_SourceVolume,
					BMR_Prop.BMR_Bkup_Filepath, BMR_Prop.Image_Bkup_Type, BMR_Prop.Image_Partitioning, BMR_Prop.Image_Bkup_Mode));

				log.WriteLog("ReturnCode - " + sVal, LOG0, DEBUG_LOG, "S");
				// Waits two seconds after launching before the status check.
				Thread.Sleep(2000);

				check_BMR_BackupStatus();

				#endregion

				log.WriteLog("BBF 11", LOG0, DEBUG_LOG, "S");

				// This is an exact string comparison. Any other text, for example "100%" or
				// "99.99%", skips cataloging with nothing logged to the backup log.
				if (BMR_Prop.BMR_INIProgress == "100.00%")
				{
					log.WriteLog("BBF 12", LOG0, DEBUG_LOG, "S");

					if (System.IO.File.Exists(BMR_Prop.BMR_Bkup_Filepath) == false)
					{
						log.WriteLog("File not exists - " + BMR_Prop.BMR_Bkup_Filepath, LOG0, BACKUP_LOG, "");
						return;
					}

					if (sBackupProgressStatus.ToUpper() == "CANCEL")
					{
						return;
					}

					log.WriteLog("BBF 13", LOG0, DEBUG_LOG, "S");

					/**********************************************************
					 * Update Catalog & Profile
					 ***/
					string sExtension = new System.IO.FileInfo(BMR_Prop.BMR_Bkup_Filepath).Extension;
					// Because the parameters are positional, "BMR" fills sPluginType, "Full" fills
					// sDependentFolder and "" fills sDependentSN. lDriveSize arrives as lFileSize,
					// but Append_Catalog_BMR overwrites it when the volume size lookup succeeds.
					Append_Catalog_BMR(sFilename, sExtension, lDriveSize, sStoreName, "BMR", "Full", "");
				}
			}
			catch (Exception Ex)
			{
				log.WriteLog("Excp(Backup_BMRFiles) - " + Ex.Message, LOG0, BACKUP_LOG, "");
			}
		}

		/// <summary>
		/// Opens a TransDB connection and fills a 22-parameter INSERT for the image file. It
		/// renames the image for VHDX, executes the insert once, and then updates the shared
		/// counters and progress objects. Every failure is logged rather than thrown.
		/// </summary>
		private void Append_Catalog_BMR(string sFilepath, string sExt, long lFileSize, string sStoreName,
			string sPluginType = "", string sDependentFolder = "", string sDependentSN = "")
		{
			bool bLPath = false;

			// Records the last stage reached so the error logs show where a failure happened: 1
			// start, 2 long path, 3 subfolder rollover, 4 first parameters, 5 sizes and rename, 6
			// before execute, 7 done.
			int iPhase = 0;
			// iRetry is a fresh local that starts at 0 and is reset after a successful insert.
			// Only one catch block runs per call, so a failure in a call goes to the "Retry File"
			// branch.
			int iRetry = 0;

			try
			{
				log.WriteLog("Calling(Append_Catalog_BMR) FileName : " + sFilepath.ToString(), LOG3, SESSION_LOG, "");

				if (sBackupProgressStatus.ToUpper() == "CANCEL")
				{
					UpdateToolStripStatus("Cancelling backup...");
					return;
				}

				// OLE DB binds parameters by position, not by name. The AddWithValue calls below
				// must therefore follow this 22-column order exactly.
				string strSQL = "INSERT INTO [Catalog_Temp](DateStamp, SetNameID, Extension, Attributes, [File], [Filename], LPathID, StoreName, " +
				"OrigSize, EncryptMethod,  BackupLocation, ModifiedDate, ProcessStage, SubFolder, Patch, FullPFolder, StoreMethod, DependentFolder, DependentSN,  [Status], PrepSize, Plugin)" +
				"  VALUES (@DateStamp, @SetNameID, @Extension, @Attributes, @File, @Filename, @LPathID, @StoreName, " +
				"@OrigSize, @EncryptMethod,  @BackupLocation, @ModifiedDate, @ProcessStage, @SubFolder, @Patch, @FullPFolder, @StoreMethod, @DependentFolder, @DependentSN,  @Status, @PrepSize, @Plugin) ";

				// Returns on cancel inside this using still pass through the finally block, which
				// closes the connection.
				using (OleDbConnection myConnection = new OleDbConnection(DBConn.ConnString_TransDB))
				{
					myConnection.Open();

					try
					{
						try
						{
							using (OleDbCommand myCommand = new OleDbCommand(strSQL, myConnection))
							{
								try
								{
									int iLPathId = 0;
									string sFName = "";					//This is flat Filename, store it in session...

									iPhase = 1;
									log.WriteLog("AppCat - Phase - " + iPhase + "; File - " + sFilepath, LOG3, DEBUG_LOG, "S");

									if (sBackupProgressStatus.ToUpper() == "CANCEL")
									{
										return;
									}

									//Delay to avoid session expire in cloud...
									Thread.Sleep(2000);

									// Same priority order as in Backup_BMRFiles. If the two
									// differ, sSource and the VHDX rename point to the wrong
									// folder.
									string sDestPath = "";
									if (Sch_Prop.bCloudService)
									{
										sDestPath = Sch_Prop.CloudServices_Path;
									}
									else if (Sch_Prop.bLocalMirror)
									{
										sDestPath = Sch_Prop.LocalMirror_Path;
									}
									else if (Sch_Prop.bCopy2Disk)
									{
										sDestPath = Sch_Prop.Copy2Disk_Path;
									}

									#region Long Path Files

									// Paths longer than LongPathFile_CharLimit go through
									// process_LongPath_Delimon. That call yields an LPathID and a
									// flat name, and @File and @Filename are then built from
									// BackupSet_Info.Long_Path plus that name.
									if (sFilepath.Length > Counter.LongPathFile_CharLimit)
									{
										bLPath = true;
									}

									//Support for Long Path
									if (bLPath)
									{
										iPhase = 2;
										log.WriteLog("AppCat - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");
										process_LongPath_Delimon(sFilepath, sExt, out iLPathId, out sFName);

										log.WriteLog("LPathID - " + iLPathId.ToString(), LOG3, SESSION_LOG, "S");
										log.WriteLog("sFName - " + sFName.ToString(), LOG3, SESSION_LOG, "S");
									}

									#endregion

									iPhase = 3;
									log.WriteLog("AppCat - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

									// Subfolder rollover uses the shared intIncCount. For example,
									// with intScanSize 100: at 0 inserted the count only goes from
									// 0 to 1, and at 100 inserted the count is above 0, so
									// IncrementFolder runs. If intScanSize is 0 the modulo throws
									// and the outer catch below logs it.
									if (Counter.Files_Inserted % intScanSize == 0)
									{
										if (Counter.Files_Inserted != 0)
										{
											if (intIncCount > 0)		//0, Skip first ($MFT)
											{
												IncrementFolder(BackupSet_Info.Next_SubFolder, true);
												log.WriteLog("Reset SubFolder - " + BackupSet_Info.Next_SubFolder.ToString(), LOG0, SESSION_LOG, "S");
											}
											intIncCount++;
										}
										else
										{
											intIncCount++;
										}
									}

									//Read file type from INI

									INIFile bmr_ini;

									// Ftype decides whether names are written as VHD or VHDX. If
									// the INI is missing, BMR_INIFType keeps its earlier value.
									if (System.IO.File.Exists(BMR_Prop.BMR_INIPath))
									{
										bmr_ini = new INIFile(BMR_Prop.BMR_INIPath);
										BMR_Prop.BMR_INIFType = bmr_ini.IniReadValue("BMR", "Ftype");
									}
									else
									{
										log.WriteLog("File not exists - " + BMR_Prop.BMR_INIPath, LOG0, BACKUP_LOG, "");
									}

									iPhase = 4;
									log.WriteLog("AppCat - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

									myCommand.Parameters.AddWithValue("@DateStamp", DateTime.Now.ToString());
									myCommand.Parameters.AddWithValue("@SetNameID", BackupSet_Info.SetNameID);
									myCommand.Parameters.AddWithValue("@Extension", BackupSet_Info.Next_Extension);
									myCommand.Parameters.AddWithValue("@Attributes", Preferences.EncryptPW.ToString());

									// For VHDX, @File is upper-cased and "VHD" becomes "VHDX", so
									// "C:.vhd" gives "C:.VHDX". @Filename replaces lower-case
									// "vhd" only, giving "C:.vhdx".
									if (bLPath)
									{
										//Long Path Files
										sFilepath = AppendBS(BackupSet_Info.Long_Path) + sFName;
										if (BMR_Prop.BMR_INIFType.ToUpper() == "VHDX")
										{
											myCommand.Parameters.AddWithValue("@File", sFilepath.ToUpper().Replace("VHD", "VHDX"));
											myCommand.Parameters.AddWithValue("@Filename", sFilepath.Replace("vhd", "vhdx"));
										}
										else
										{
											myCommand.Parameters.AddWithValue("@File", sFilepath.ToUpper());
											myCommand.Parameters.AddWithValue("@Filename", sFilepath);
										}
										myCommand.Parameters.AddWithValue("@LPathID", iLPathId);
									}
									else
									{
										if (BMR_Prop.BMR_INIFType.ToUpper() == "VHDX")
										{
											myCommand.Parameters.AddWithValue("@File", sFilepath.ToUpper().Replace("VHD", "VHDX"));
											myCommand.Parameters.AddWithValue("@Filename", sFilepath.Replace("vhd", "vhdx"));
										}
										else
										{
											myCommand.Parameters.AddWithValue("@File", sFilepath.ToUpper());
											myCommand.Parameters.AddWithValue("@Filename", sFilepath);
										}
										myCommand.Parameters.AddWithValue("@LPathID", 0);
									}

									long lPrepSize = 0;

									//Move to SubFolder
									string sSource;
									Delimon.Win32.IO.FileInfo objInfo;

									try
									{
										// The volume is addressed by the upper-cased name without
										// ".VHD", so "C:.vhd" becomes "C:". This call sets the
										// TotalNumberOfBytes and TotalNumberOfFreeBytes fields
										// that are read here and in every later size calculation.
										GetFreeSpaceThresholdKernal(sFilepath.ToUpper().Replace(".VHD", ""));
										lFileSize = (long)TotalNumberOfBytes;
										lPrepSize = lFileSize;

										// A fixed image uses the full volume size for both sizes.
										// A dynamic image records the used bytes as its original
										// size; for example, 500,000,000,000 total minus
										// 200,000,000,000 free gives 300,000,000,000. Its prep
										// size is the actual image length, read before any VHDX
										// rename changes the name. If this block throws, lFileSize
										// keeps the caller's value and lPrepSize is whatever it
										// held when the throw happened.
										if (BMR_Prop.Image_Bkup_Type == "Dynamic")
										{
											lFileSize = (long)(TotalNumberOfBytes - TotalNumberOfFreeBytes);
											sSource = AppendBS(sDestPath) + AppendBS(BackupSet_Info.Next_SubFolder) + sStoreName;
											objInfo = new Delimon.Win32.IO.FileInfo(sSource);
											lPrepSize = objInfo.Length;
										}
									}
									catch { }

									try
									{
										iPhase = 5;
										log.WriteLog("AppCat - Phase - " + iPhase + "; File - " + sFilepath, LOG3, DEBUG_LOG, "S");

										if (BMR_Prop.BMR_INIFType.ToUpper() == "VHDX")
										{
											myCommand.Parameters.AddWithValue("@StoreName", sStoreName.Replace("vhd", "vhdx"));

											//Rename at target location
											string sSourceVD;
											sSourceVD = AppendBS(sDestPath) + AppendBS(BackupSet_Info.Next_SubFolder) + sStoreName;
											// The rename happens before the INSERT. If the image
											// file is missing, Move throws, the catch below logs
											// it, and no row is written.
											Delimon.Win32.IO.File.Move(sSourceVD, sSourceVD.Replace("vhd", "vhdx"));
										}
										else
										{
											myCommand.Parameters.AddWithValue("@StoreName", sStoreName);
										}

										myCommand.Parameters.AddWithValue("@OrigSize", lFileSize);
										myCommand.Parameters.AddWithValue("@EncryptMethod", Sch_Prop.EncryptMethod);     //0-None; 1-BF
										myCommand.Parameters.AddWithValue("@BackupLocation", Sch_Prop.BackupLocation);   //0-Local; 1-Offsite
										myCommand.Parameters.AddWithValue("@ModifiedDate", DateTime.Now.ToString());
										myCommand.Parameters.AddWithValue("@ProcessStage", "4");
										myCommand.Parameters.AddWithValue("@SubFolder", "/" + BackupSet_Info.Next_SubFolder);

										//For patch - (0-Actual/1 & 2-Patch)
										myCommand.Parameters.AddWithValue("@Patch", 0);
										myCommand.Parameters.AddWithValue("@FullPFolder", "Full");
										myCommand.Parameters.AddWithValue("@StoreMethod", 1);
										myCommand.Parameters.AddWithValue("@DependentFolder", sDependentFolder);
										myCommand.Parameters.AddWithValue("@DependentSN", sDependentSN);
										myCommand.Parameters.AddWithValue("@Status", 2);    //For Diff/Incr. - Ready for Copy / Hold
										myCommand.Parameters.AddWithValue("@PrepSize", lPrepSize);
										myCommand.Parameters.AddWithValue("@Plugin", "Full Image Backup");

										iPhase = 6;
										log.WriteLog("AppCat - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");

										// This is the last cancel check, and it comes after a VHDX
										// rename has already taken place.
										if (sBackupProgressStatus.ToUpper() == "CANCEL")
										{
											return;
										}

										myCommand.ExecuteNonQuery();
										iRetry = 0;

										if (BMR_Prop.BMR_INIFType.ToUpper() == "VHDX")
										{
											if (BMR_Prop.Image_Bkup_Type == "Dynamic")
											{
												log.WriteLog("FILE SELECTED: " + sFilepath.Replace("vhd", "vhdx") + "  -  (Orig.Size: " + ((long)(TotalNumberOfBytes - TotalNumberOfFreeBytes)).ToString("N0") + " Bytes)", LOG2, BACKUP_LOG, "S");
											}
											else
											{
												log.WriteLog("FILE SELECTED: " + sFilepath.Replace("vhd", "vhdx") + "  -  (Orig.Size: " + lFileSize.ToString("N0") + " Bytes)", LOG2, BACKUP_LOG, "S");
											}
										}
										else
										{
											if (BMR_Prop.Image_Bkup_Type == "Dynamic")
											{
												log.WriteLog("FILE SELECTED: " + sFilepath + "  -  (Orig.Size: " + ((long)(TotalNumberOfBytes - TotalNumberOfFreeBytes)).ToString("N0") + " Bytes)", LOG2, BACKUP_LOG, "S");
											}
											else
											{
												log.WriteLog("FILE SELECTED: " + sFilepath + "  -  (Orig.Size: " + lFileSize.ToString("N0") + " Bytes)", LOG2, BACKUP_LOG, "S");
											}
										}

										// Counters change only after a successful insert.
										// Bytes_Inserted grows by the used bytes for dynamic
										// images and by the full size for fixed ones.
										Counter.Files_Inserted++;

										#region Counter - BMR Backup

										if (BMR_Prop.Image_Bkup_Type == "Dynamic")
										{
											Counter.Bytes_Inserted += (long)(TotalNumberOfBytes - TotalNumberOfFreeBytes);
										}
										else
										{
											Counter.Bytes_Inserted += lFileSize;
										}

										bResetQLimit = true;				//Reset batch size based on file size for next batch...
										IsBatchCompleted = false;

										#region Preparation Values

										IsPrepCompleted = true;
										Thread.Sleep(2000);

										// The preparation object is created lazily and then
										// receives the running file and byte totals from Counter.
										if (objPrepSet == null)
										{
											objPrepSet = new ScanEngine();
										}

										//To Calculate Percentage
										objPrepSet.FilesPrepared = System.Convert.ToInt64(Counter.Files_Inserted);
										objPrepSet.BA_BytesPrepared = System.Convert.ToInt64(Counter.Bytes_Inserted);

										#endregion

										#region Transfer Values

										if (objTransfer == null)
										{
											objTransfer = new TransferLibrary();
										}

										// Files and original bytes come from the cumulative
										// counters. BytesPrepared is set to this image's lPrepSize
										// alone and is not added to a running total.
										intTotalFilesTransferred = Counter.Files_Inserted;
										lngTraTotOrigSize = System.Convert.ToInt64(Counter.Bytes_Inserted);
										lngTraTotPrepSize = lPrepSize;

										objTransfer.FilesTransferred = intTotalFilesTransferred;
										objTransfer.BytesTransferred = lngTraTotOrigSize;
										objTransfer.BytesPrepared = lngTraTotPrepSize;

										#endregion

										#region BackupAudit Values

										objPrepSet.BA_CBytesPrepared = lngTraTotOrigSize;

										BA_Skipped = Counter.Files_Inserted_Excp;
										BA_Selected = Counter.Files_Inserted;
										BA_Prepared = System.Convert.ToInt64(objPrepSet.FilesPrepared);
										BA_Transferred = intTotalFilesTransferred;

										// Prepared and transferred bytes accumulate lPrepSize.
										// Selected bytes grow by the used bytes for dynamic
										// images; for fixed images they are set equal to the
										// running prepared total.
										BA_PreparedBytes = BA_PreparedBytes + lPrepSize;
										BA_TransferredBytes = BA_TransferredBytes + lPrepSize;

										if (BMR_Prop.Image_Bkup_Type == "Dynamic")
										{
											BA_SelectedBytes = BA_SelectedBytes + (long)TotalNumberOfBytes - (long)TotalNumberOfFreeBytes;
										}
										else
										{
											BA_SelectedBytes = BA_PreparedBytes;
										}

										#endregion

										#endregion

										// Log level 1 reports the original size, while levels 2
										// and 3 report the prep size. Any other level writes no
										// COPIED line.
										string sTargetFolder = AppendBS(sDestPath) + AppendBS(BackupSet_Info.Next_SubFolder);

										if (BMR_Prop.BMR_INIFType.ToUpper() == "VHDX")
										{
											if (RKey.LOG_LEVEL == 1)
											{
												log.WriteLog("COPIED: " + sFilepath.Replace("vhd", "vhdx") + " to " + sTargetFolder + "  -  (Orig.Size: " + lFileSize.ToString("N0") + " Bytes)", LOG1, BACKUP_LOG, "S");
											}
											else if (RKey.LOG_LEVEL == 2)
											{
												log.WriteLog("COPIED: " + sFilepath.Replace("vhd", "vhdx") + " to " + sTargetFolder + "  -  (Comp.Size: " + lPrepSize.ToString("N0") + " Bytes)", LOG2, BACKUP_LOG, "S");
											}
											else if (RKey.LOG_LEVEL == 3)
											{
												log.WriteLog("COPIED: " + sFilepath.Replace("vhd", "vhdx") + " to " + sTargetFolder + "  -  (Comp.Size: " + lPrepSize.ToString("N0") + " Bytes)", LOG3, BACKUP_LOG, "S");
											}
										}
										else
										{
											if (RKey.LOG_LEVEL == 1)
											{
												log.WriteLog("COPIED: " + sFilepath + " to " + sTargetFolder + "  -  (Orig.Size: " + lFileSize.ToString("N0") + " Bytes)", LOG1, BACKUP_LOG, "S");
											}
											else if (RKey.LOG_LEVEL == 2)
											{
												log.WriteLog("COPIED: " + sFilepath + " to " + sTargetFolder + "  -  (Comp.Size: " + lPrepSize.ToString("N0") + " Bytes)", LOG2, BACKUP_LOG, "S");
											}
											else if (RKey.LOG_LEVEL == 3)
											{
												log.WriteLog("COPIED: " + sFilepath + " to " + sTargetFolder + "  -  (Comp.Size: " + lPrepSize.ToString("N0") + " Bytes)", LOG3, BACKUP_LOG, "S");
											}
										}
									}
									catch (Exception Ex)
									{
										// On the first failure the method logs a retry and
										// waits 5 seconds. The failure is counted in
										// Files_Inserted_Excp.
										if (iRetry == 0)
										{
											iRetry++;
											log.WriteLog("Retry File - " + sFilepath + " => " + Ex.Message, LOG0, BACKUP_LOG, "S");
											Thread.Sleep(5000);
											Counter.Files_Inserted_Excp++;
										}
										else
										{
											log.WriteLog("Excp(Append_Catalog_BMR) - Phase - " + iPhase + " :: " + sFilepath + " => " + Ex.Message, LOG0, BACKUP_LOG, "S");
											Counter.Files_Inserted_Excp++;
											iRetry = 0;
										}
									}
								}
								catch (Exception Ex)
								{
									if (iRetry == 0)
									{
										iRetry++;
										log.WriteLog("Retry File - " + sFilepath + " => " + Ex.Message, LOG0, BACKUP_LOG, "S");
										Thread.Sleep(5000);
										Counter.Files_Inserted_Excp++;
									}
									else
									{
										log.WriteLog("Excp(Append_Catalog_BMR) - Phase - " + iPhase + " :: " + sFilepath + " => " + Ex.Message, LOG0, BACKUP_LOG, "S");
										Counter.Files_Inserted_Excp++;
										iRetry = 0;
									}
								}

								// Disposes the command explicitly inside its using block before
								// marking phase 7.
								myCommand.Dispose();
								iPhase = 7;
								log.WriteLog("AppCat - Phase - " + iPhase, LOG3, DEBUG_LOG, "S");
							}
						}
						catch (Exception Ex)
						{
							log.WriteLog("Error(Append_Catalog_BMR) - " + Ex.Message, LOG3, SESSION_LOG, "S");
						}
					}
					finally
					{
						// Runs on every exit from the inner block, including the early returns on
						// cancel.
						myConnection.Close();
						myConnection.Dispose();
					}
				}
			}
			catch (Exception Ex)
			{
				log.WriteLog("Excp(Append_Catalog_BMR) - Phase - " + iPhase
					+ " :: " + Ex.Message, LOG0, BACKUP_LOG, "S");
			}
		}

		#endregion

		//For final scan updates...

		#region Private Methods - Scan_Final_Update

		private void Scan_Final_Update()
		{
			// Finishes a scan. For non-BMR sets, files listed in RBScanFailed are re-catalogued
			// through get_Failed_Files_Collection, gen_Trans_DB and Append_Catalog. The method
			// then handles cancellation, updates the temporary DB counts and the backup audit, and
			// writes the summary counts.
			try
			{
				log.WriteLog("Calling(Scan_Final_Update)...", LOG3, SESSION_LOG, "S");

				#region RBScanFailed file

				//At last, check for the RBScanFailed.txt file...
				if (!BackupSet_Info.BMR && System.IO.File.Exists(RBScanFailed))
				{
					// BMR sets never reach this branch, because the condition excludes them.
					log.WriteLog("RBScanFailed.txt file exists.", LOG0, SESSION_LOG, "S");

					get_Failed_Files_Collection();

					log.WriteLog("Files_Inserted count - " + Counter.Files_Inserted, LOG0, SESSION_LOG, "S");
					log.WriteLog("RBScanFailed count - " + lstFinalList.Count, LOG0, SESSION_LOG, "S");

					if (lstFinalList.Count > 0)
					{
						// bRBScanFailed is set before Append_Catalog runs, for this pass over
						// lstFinalList.
						gen_Trans_DB();
						bRBScanFailed = true;
						Append_Catalog();
					}
				}

				#endregion

				if (sBackupProgressStatus.ToUpper() == "CANCEL")
				{
					log.WriteLog("Backup cancelled.", LOG0, BACKUP_LOG, "S");

					// CancelBackup is called, but the method keeps going, so the counts and the
					// audit are still written for a cancelled backup.
					CancelBackup();
				}

				if (bSessionQuotaLimitReached)
				{
					log.WriteLog("Backup completed - Session quota limit reached.", LOG0, BACKUP_LOG, "S");
				}

				IsScanCompleted = true;

				// The zero-count check runs after the count update, in this order.
				UpdateCount_DBTemp();					//v7 - Chk SetID field - LastGoodBackup / LastBackupUpdate

				Check_ZeroCountRecords_DBTemp();		//Check for records contains 0; update to 2

				//If backup completed for all profiles/datatypes - new function

				if (IsScanCompleted)
				{
					// An Access 2003 database uses the MDB audit update; every other DB type uses
					// the SQL version.
					if (DBConn.DB_Type == (int)DBTypes.Access2K3DB)
					{
						Scan_Update_BackupAudit_MDB();		//v7 - ok2 - Chk OldML table
					}
					else
					{
						Scan_Update_BackupAudit_SQL();		//v7 - ok2 - Chk OldML table
					}
				}

				// The divider is written only when files were inserted. The session log line also
				// shows Files_Scanned in parentheses.
				if (Counter.Files_Inserted > 0)
				{
					log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
				}
				log.WriteLog("SCAN: Identified " + Counter.Files_Inserted.ToString() + " files to Transfer.", LOG0, BACKUP_LOG, "S");
				log.WriteLog("SCAN: Identified " + Counter.Files_Inserted.ToString() + "(" + Counter.Files_Scanned.ToString() + ") files to Transfer.", LOG0, SESSION_LOG, "S");

				log.WriteLog("------------------------------------------------------------------------------------------", LOG0, BACKUP_LOG, "S");
				log.WriteLog("Skipped files Count    : " + Counter.Files_Skipped.ToString(), LOG2, BACKUP_LOG, "S");
				log.WriteLog("LongPath files Count   : " + Counter.LongPath_Files_Count.ToString(), LOG2, BACKUP_LOG, "S");

				// The VSS count line appears only when VSS_Count is above 0, and the failed count
				// only when VSS_Failed is also above 0.
				if (Counter.VSS_Count > 0)
				{
					log.WriteLog("VSS files Count        : " + Counter.VSS_Count.ToString(), LOG2, BACKUP_LOG, "S");

					if (Counter.VSS_Failed > 0)
					{
						log.WriteLog("VSS failed Count       : " + Counter.VSS_Failed.ToString(), LOG2, BACKUP_LOG, "S");
					}
				}

				log.WriteLog("Excluded Files Count   : " + lstExcludedFiles.Count.ToString(), LOG2, BACKUP_LOG, "S");
				log.WriteLog("Files Exclusions Count : " + lstFileExclusions.Count.ToString(), LOG2, BACKUP_LOG, "S");

				if (Counter.Files_Inserted_Excp > 0)
				{
					log.WriteLog("File Exceptions Count  : " + Counter.Files_Inserted_Excp.ToString(), LOG2, BACKUP_LOG, "S");
				}
				log.WriteLog("------------------------------------------------------------------------------------------", LOG2, BACKUP_LOG, "S");
			}
			catch (Exception Ex)
			{
				log.WriteLog("Excp(Scan_Final_Update) - " + Ex.Message, LOG0, BACKUP_LOG, "");
			}
		}

		#endregion

		#region Private Methods - update_BMR_Mode

		/// <summary>
		/// This returns the size field of the drive whose letter matches sFilename's first
		/// character, or an empty string. An Online mode becomes Offline when that drive is
		/// removable and sFilename, in its .vhd form, names its root.
		/// </summary>
		private string update_BMR_Mode(string sFilename)
		{
			string bmr_driveValue = "";

			try
			{
				log.WriteLog("Calling(update_BMR_Mode)...", LOG3, SESSION_LOG, "S");

				//Offline, Online
				//If Online then update the mode by drive type(LocalDisk or USBDisk)
				if (BMR_Prop.Image_Bkup_Mode == "Online")
				{
					// In Offline mode nothing is checked and "" is returned, so Backup_BMRFiles
					// logs "Unable to get disk size" and keeps lDriveSize at 0.
					string[] sLocalDisks;
					clsDiskInfoEx objDiskInfo = new clsDiskInfoEx();

					sLocalDisks = objDiskInfo.GetAllLocalDrives();

					if (sLocalDisks.Length > 0)
					{
						log.WriteLog("UBM : " + sLocalDisks.Length, LOG0, DEBUG_LOG, "S");

						for (int ldCtr = 0; ldCtr < sLocalDisks.Length; ldCtr++)
						{
							string sValue = sLocalDisks[ldCtr];
							// Empty entries and entries reading "n/a" in any casing are skipped.
							if (!string.IsNullOrEmpty(sValue))
							{
								log.WriteLog("sValue - " + sValue, LOG0, DEBUG_LOG, "S");

								if (sValue.ToLower() != "n/a")
								{
									// The first characters are compared case-sensitively, so "c"
									// does not match "C".
									if (sValue.Substring(0, 1) == sFilename.Substring(0, 1))
									{
										// Fields are separated by '='. Field 0 is compared with
										// the root, field 2 with "Removable", and field 4 is the
										// returned size. An entry with fewer than five fields
										// leaves the size empty, because the IndexOutOfRange error
										// is swallowed.
										string[] sDriveList = sValue.Split(new Char[] { '=' });

										try
										{
											bmr_driveValue = sDriveList[4].ToString();

											if (bmr_driveValue.EndsWith("\\"))
											{
												// When the value ends in a backslash, Replace
												// removes every backslash in it, not only the last.
												bmr_driveValue = bmr_driveValue.Replace("\\", "");
											}
											log.WriteLog("sDiskSpace - " + bmr_driveValue, LOG0, DEBUG_LOG, "S");
										}
										catch
										{
										}

										// For example, "E:.vhd" becomes "E:\", which matches when
										// field 0 is "E:" and field 2 is "Removable", and the mode
										// then becomes Offline.
										if ((sFilename.Replace(".vhd", "\\") == sDriveList[0] + "\\") && (sDriveList[2] == "Removable"))
										{
											BMR_Prop.Image_Bkup_Mode = "Offline";
										}
										// Stops at the first drive whose first letter matches,
										// whether or not the mode changed.
										break;
									}
								}
							}
						}
					}
				}
			}
			catch (Exception Ex)
			{
				log.WriteLog("Excp(update_BMR_Mode) - " + Ex.Message, LOG0, BACKUP_LOG, "S");
			}

			return bmr_driveValue;
		}

		#endregion
	}
}
