/*
 * Finds the newest backup catalog on an FTP server or under a local or network root folder,
 * unpacks password-protected archives, moves files into place and pulls key=value settings out of
 * text. Both catalog searches work the same way: they walk each top-level entry, list the files
 * matching "backup!mdb*" and keep the one with the latest date. The folder is returned and the
 * catalog file is handed back through a ref parameter. Status and progress go through the form's
 * setDisplayText, ProgressMax and IncrementProgress. The form-level bCancelled flag is polled
 * inside the loops, so a cancel makes the method return null or false early.
 */
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using Restore.UIControls;
using rbManager = Restore.UIControls.Manager;
using Xceed.Zip;
using Xceed.FileSystem;

namespace CalbeZo
{
	/// <summary>
	/// Summary description for frmEncryptionKey.
	/// </summary>
	public partial class frmEncryptionKey : System.Windows.Forms.Form
	{
        /// <summary>
        /// Get Server Latest Folder from Server utilizing the FTP Objects & Functions
        /// </summary>
        /// <param name="strLatestMDB">the Name of the File that will be Overwitten during the RECOVER Operation</param>
        /// <returns>the server Path that has the latest catalog database</returns>
		private string  GetServerLatestFolder(ref string strLatestMDB)
		{
            Dart.PowerTCP.Ftp.Listing lRootFolders = null;
            Dart.PowerTCP.Ftp.Listing lCatalogFiles= null;
            // dLatestCatalogDate starts at DateTime.MinValue, so the first catalog seen always
            // qualifies, even one whose date could not be parsed.
            DateTime  dLatestCatalogDate=DateTime.MinValue, dLatestCatalog;
            string sLatestFoldertoRestore=null;
            string[] sTimeStampParts;
            string sCatalogdatetime=null;
            setDisplayText("Searching for latest catalog on Server(frmEK)...");
            try
			{
                if (Manager.sCommArg == "DR")
                {
                    setDisplayText("RECOVER: Identifying Catalog to Restore ...");
                }
                else
                {
                    setDisplayText("Identifying Catalog to Restore ...");
                }
                // If the first listing returns null, SambaRetryCNT is reset and DoFTPListing_New
                // is tried with "*.*". If that also gives null, reading Count throws, the outer
                // catch swallows it, and the method ends at the no-catalog message.
                lRootFolders = DoFTPListing("*");
                if (lRootFolders == null)
                {
                    SambaRetryCNT = 0;
                    lRootFolders = DoFTPListing_New("*.*");
                }
				if(lRootFolders.Count>0)
				{
                    if (Manager.sCommArg == "DR")
                    {
                        setDisplayText("CATALOG: Find Latest Catalog");
                    }
                    else
                    {
                        setDisplayText("CATALOG: Find Latest Catalog");
                    }
					// The progress maximum is the number of root entries; IncrementProgress(1) at
					// the end of each pass fills the bar.
					ProgressMax = lRootFolders.Count;
					foreach(Dart.PowerTCP.Ftp.ListEntry rootFolder in lRootFolders)
					{
                        if (Manager.sCommArg == "DR")
                        {
                            setDisplayText("RECOVER, Checking Folder: /" + rootFolder.Name.ToString() + "/");
                        }
                        else
                        {
                            setDisplayText("Checking Folder: /" + rootFolder.Name.ToString() + "/");
                        }
						// bsNewSambaDR selects the server layout. In this branch each root entry
						// of type Directory is searched for "backup!mdb*.*" in the path built from
						// sFTPDirectory and the entry's name.
						if (bsNewSambaDR)
						{
							if(rootFolder.Type == Dart.PowerTCP.Ftp.EntryType.Directory)
							{
                                lCatalogFiles = DoFTPListing_New(Manager.AppendFS(sFTPDirectory, rootFolder.Name) + "backup!mdb*.*");
								if(lCatalogFiles!=null)
								{
									foreach(Dart.PowerTCP.Ftp.ListEntry catalog in lCatalogFiles)
									{
										if(catalog.TimeStamp=="")
											dLatestCatalog = DateTime.MinValue;
										else
										{
											try
											{
												// A Unix-style FTP listing shows "Mon DD HH:MM" for
												// recent files and "Mon DD YYYY" for older ones, so
												// a colon means the year is missing and the current
												// year is inserted. For example, "Mar 05 14:30"
												// becomes "Mar 05 <current year> 14:30".
												if(catalog.TimeStamp.IndexOf(":")>0)
												{
													sTimeStampParts = catalog.TimeStamp.Split(' ');
													// The check is only for two parts, yet sTimeStampParts[2] is
													// also read; any exception here is caught below and
													// the catalog is then dated DateTime.MinValue.
													if(sTimeStampParts.Length >= 2)
														sCatalogdatetime = sTimeStampParts[0] + " " + sTimeStampParts[1] + " " + System.DateTime.Now.Year.ToString() + " " + sTimeStampParts[2];
													else
														sCatalogdatetime = "Jan 01 1990 12:00";
												}
												else
													sCatalogdatetime = catalog.TimeStamp;
												// Convert.ToDateTime parses with the current
												// culture; a string it cannot read lands in the
												// catch, and the catalog is dated MinValue.
												dLatestCatalog = System.Convert.ToDateTime(sCatalogdatetime);
											}
											catch (Exception ex)
											{
												dLatestCatalog = DateTime.MinValue;
											}
										}
										// The comparison uses >=, so among catalogs with equal
										// dates the one listed last wins, and an undated catalog
										// is still picked when nothing newer exists. Only the file
										// name is stored in strLatestMDB, not a full path.
										if(dLatestCatalog >= dLatestCatalogDate)
										{
											dLatestCatalogDate = dLatestCatalog;
											sLatestFoldertoRestore = rootFolder.Name;
											strLatestMDB = catalog.Name;
										}
                                        // Cancelling inside the catalog loop returns null straight
                                        // away, skipping the no-catalog message below.
                                        if (bCancelled)
                                            return null;
									}
								}
							}
						}
						else
						{
							// In the older layout the root entries are files, and a catalog's
							// extension must equal the entry's name. For an entry "U1" the pattern
							// ends in "backup!mdb*.U1".
							if(rootFolder.Type == Dart.PowerTCP.Ftp.EntryType.File)
							{
                                lCatalogFiles = DoFTPListing(Manager.AppendFS(sFTPDirectory, rootFolder.Name) + "backup!mdb*." + rootFolder.Name);
                                if(lCatalogFiles!=null)
								{
									foreach(Dart.PowerTCP.Ftp.ListEntry catalog in lCatalogFiles)
									{
										if(catalog.TimeStamp=="")
											dLatestCatalog = DateTime.MinValue;
										else
										{
											try
											{
												if(catalog.TimeStamp.IndexOf(":")>0)
												{
													// The timestamp handling is the same as in the
													// directory branch: the current year is inserted for
													// time-style stamps, and any parse failure gives
													// MinValue.
													sTimeStampParts = catalog.TimeStamp.Split(' ');
													if(sTimeStampParts.Length >=2)
														sCatalogdatetime = sTimeStampParts[0] + " " + sTimeStampParts[1] + " " + System.DateTime.Now.Year.ToString() + " " + sTimeStampParts[2];
													else
														sCatalogdatetime = "Jan 01 1990 12:00";
												}
												else
													sCatalogdatetime = catalog.TimeStamp;
												dLatestCatalog = System.Convert.ToDateTime(sCatalogdatetime);
											}
											catch (Exception ex)
											{
												dLatestCatalog = DateTime.MinValue;
											}
										}
										if(dLatestCatalog >= dLatestCatalogDate)
										{
											dLatestCatalogDate = dLatestCatalog;
											sLatestFoldertoRestore = rootFolder.Name;
											strLatestMDB = catalog.Name;
										}
                                        if (bCancelled)
                                            return null;
									}
								}
							}
						}
                        // The progress step is counted per root entry, whether or not the entry
                        // matched the layout's expected type.
                        IncrementProgress(1);
                        if (bCancelled)
                            return null;
					}
				}
			}
			catch(Exception ex)
			{
			}
			// The error box appears only when no catalog was chosen at all, including after a
			// swallowed listing failure.
			if(sLatestFoldertoRestore==null)
				MessageBox.Show("No Catalog found on the Server","Catalog Error",MessageBoxButtons.OK, MessageBoxIcon.Error);
            return sLatestFoldertoRestore;
		}

        /// <summary>
        /// Get latest Directory for folders from Local or a Network drive
        /// </summary>
        /// <param name="strPath">the path to look into</param>
        /// <param name="strLatestMDB">the Name of the File that will be Overwitten during the RECOVER Operation</param>
        /// <returns>the path that has the latest catalog database</returns>
		private string  GetLatestFolder(string strPath, ref string strLatestMDB)
		{
            DirectoryInfo oRootFolder;
            DirectoryInfo[]  oUserFolders;
			FileInfo[ ] oCatalogs;
			DateTime dCatalogLastUpdatedtime = DateTime.MinValue;
			string strLatestPath = null;
            try
            {
                oRootFolder = new DirectoryInfo(strPath);
				// There are three failure cases: the root is missing, it has no subfolders, or no
				// subfolder holds a matching catalog. Each shows a message box and returns null.
				if(oRootFolder.Exists)
				{
					oUserFolders = oRootFolder.GetDirectories();
					if(oUserFolders.Length>0)
					{
						setDisplayText("Scanning Root Folder...");
						// The maximum is fixed at 100, and each folder adds one step.
						ProgressMax = 100;
						foreach(DirectoryInfo oFolder in oUserFolders)
						{
							// Only the folder's top level is searched, and the catalog's extension
							// must equal its folder's name. For example, folder "U1" accepts
							// "backup!mdb01.U1" but not "backup!mdb01.U2".
							oCatalogs = oFolder.GetFiles("backup!mdb*."+oFolder.Name, SearchOption.TopDirectoryOnly);
							foreach(FileInfo catalog in oCatalogs)
							{
								// The comparison is strictly greater, so the first catalog found
								// keeps a tie, unlike the server search, which keeps the last.
								// Here strLatestMDB receives the full path.
								if(catalog.LastWriteTime > dCatalogLastUpdatedtime)
								{
									dCatalogLastUpdatedtime = catalog.LastWriteTime;
									strLatestPath = oFolder.FullName;
									strLatestMDB = catalog.FullName;
								}
							}
							// The cancel check comes after each folder's catalogs have all been
							// compared, so a cancel takes effect at folder granularity.
							if(bCancelled)
								return null;
                            IncrementProgress(1);
						}
						if(strLatestPath==null)
                            MessageBox.Show("Selected Folder doesn't have any Catalog File, Please select a different folder","User Root Folder",MessageBoxButtons.OK, MessageBoxIcon.Error);
					}
					else
        		        MessageBox.Show("User Root Folder doesn't have any data in it, Please select a different folder","User Root Folder",MessageBoxButtons.OK, MessageBoxIcon.Error);
				}
				else
		            MessageBox.Show("User Root Folder doesn't exist, Please select a different folder","User Root Folder",MessageBoxButtons.OK, MessageBoxIcon.Error);
			}
            catch (Exception ex)
            {
                // An I/O error, such as a folder that cannot be read, shows this message and
                // returns the best folder found before the error, or null.
                MessageBox.Show("Error in retrieving latest folder, Error: " + ex.Message);
            }
			return strLatestPath;
		}
		//SREST: Support Decompress file with new key
		private bool DecompressFile(string strSource, string strDest, string strKey, Boolean bTextFormat, Boolean bBase)
		{
			// Extracts strSource into the directory of strDest, using the normalized key as the
			// password. Success is decided afterwards only by whether strDest exists; when it
			// does, strSource is deleted. The archive comment is left in sUnZipFile.
			bool bRetVal = false;
			ZipArchive zArchive;
			DiskFolder destinationFolder;
			FileSystemEvents zEvents = new FileSystemEvents();
			//--
			string zFileName = null;
			string zComment = null;
			string zErr = null;
			//--
			string sSpecialChar = null;
			string strEnteredKey = strKey;
			// The normalized key is checked for this trailing character to choose the extraction
			// route.
			char strSpecialChar = 'Û';
			object oBase;
			Boolean bReWriteComm = false;
			int methodIndex = 0;
			string strDestPath = Path.GetDirectoryName(strDest);

			try
			{
				if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "SREST")
				{
					Manager.WriteLog("Calling DecompressFile()..." + bTextFormat.ToString(), 3);
				}

				// With bTextFormat false, the key is converted by ConvertKeytoText. Otherwise its
				// length is adjusted for the method chosen in frmMyServer.cmbMethod, where
				// selection 1 maps to index 0 and every other index passes through unchanged, so 2
				// stays 2 and 1 becomes 0.
				if (bTextFormat == false)
				{
					strKey = Manager.ConvertKeytoText(strEnteredKey);
				}
				// *************** SREST: supporting new Key
				else
				{
					int processMethod = frmMyServer.cmbMethod.SelectedIndex;
					if (processMethod == 1)
						methodIndex = 0;
					else
						methodIndex = processMethod;
					strKey = Manager.CheckandAddKeyLength(strEnteredKey, methodIndex);
				}

				//Array strkey is converted intothe string strKey now looop for entire string (rather then doing for strKey[0]) to check for the special char
				sSpecialChar = strSpecialChar.ToString();
				if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "SREST")
				{
					Manager.WriteLog("strSpecialChar - " + sSpecialChar, 3);
				}
				//********* SREST :Checking the Key ends with special character or contains unicode character || Fix issue with unicode char String entered 
				// **** get the filename(decompressed file) and comment data (session file path) From restorecontrol *****

				// if key ends with 'û' or the same key contains unicode char
				if (strKey.EndsWith(sSpecialChar) == true || Manager.HasUnicodeChar(strKey) == true)
				{
					// This part of code will be used if the SREST key contains unicode char or ends with "û"
					if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "SREST")
						Manager.WriteLog("Key with unicode chars, Decompress with old method", 3);

					try
					{
						// Manager.DecompressFile fills zFileName, zComment and zErr through ref. A
						// false return is logged with zErr and ends the method.
						bRetVal = Manager.DecompressFile(strSource, strDestPath, strKey, ref zFileName, ref zComment, ref zErr);
						if (bCancelled == true)
						{
							return false;
						}

						// In this route sUnZipFile takes the comment returned by
						// Manager.DecompressFile.
						sUnZipFile = zComment;

						if (bRetVal == false)
						{
							if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "SREST")
								Manager.WriteLog("Error in decompressing file, File: " + strSource + " Error: " + zErr, 3);
							return false;
						}
					}
					catch (Exception ex)
					{
						if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "SREST")
							Manager.WriteLog("Error in decompressing file,  File: " + strSource + "Error: " + zErr + ": " + ex.Message, 3);
						return false;
					}
				}
				else
				{
					// ---- Previous implementation - start unzipping file now just on T value and not contineous stream as done previously -----
					zEvents.ByteProgression += new ByteProgressionEventHandler(zEvents_ByteProgression);
					// The progress and exception handlers are attached before extraction, so they
					// fire for every byte and item copied.
					zEvents.ItemProgression += new ItemProgressionEventHandler(zEvents_ItemProgression);
					zEvents.ItemException += new ItemExceptionEventHandler(zEvents_ItemException);
					// bBase is boxed and passed as the user-data argument of CopyTo, which the
					// event handlers then receive.
					oBase = bBase;
					try
					{
						zArchive = new Xceed.Zip.ZipArchive(new DiskFile(strSource));
						// The default decryption password applies the key to every encrypted entry
						// in the archive.
						zArchive.DefaultDecryptionPassword = strKey;
						destinationFolder = new DiskFolder(strDestPath);
						zComment = zArchive.Comment;
						// GetFiles(true) is recursive, so files inside folders of the archive are
						// extracted too.
						AbstractFile[] files = zArchive.GetFiles(true);

						foreach (ZippedFile file in files)
						{
								// The overwrite flag replaces files already in the destination
								// folder. sUnZipFile ends holding the comment of the last file
								// copied.
								file.CopyTo(zEvents, oBase, destinationFolder, true);
								sUnZipFile = file.Comment;
								if (bCancelled == true)
								{
									return false;
								}
						}
					}
					catch (Exception ex)
					{
						if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "SREST")
							Manager.WriteLog("Error in decompressing file,  File: " + strSource + "Error: " + ex.Message, 3);
						return false;
					}
				}
				//**** SREST : Delete the compressed file after decompressing the file
				if (File.Exists(strDest) == true)
				{
					if (File.Exists(strSource) == true)
						File.Delete(strSource);
					if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "SREST")
						Manager.WriteLog("File Successfully Decrypted, " + strDest, 3);
					return true;
				}
				else
				{
					if (Manager.DevLog.ToUpper() == "TRUE" || Manager.DevLog.ToUpper() == "SREST")
						Manager.WriteLog("Error in Decompressing file , " + strDest , 3);
					return false;
				}
			}
			catch (Exception ex)
			{
				if (Manager.DevLog.ToUpper()== "TRUE" || Manager.DevLog.ToUpper() == "SREST")
					Manager.WriteLog("Error in DecompressFile() - " +  ex.Message,3);
			}
			return true;
		}

        /// <summary>
        /// Move a File from one location to other
        /// </summary>
        /// <param name="strSource">Source FIle Name</param>
        /// <param name="strDest">Destination File Name</param>
        /// <returns>String</returns>
		private string File_Rename_Old(string strSource, string strDest)
		{
            string strRetFile=null;
			try
			{
                // The destination is deleted first because FileInfo.MoveTo throws when the target
                // file already exists. The method returns strDest on success, or null when the
                // source is missing or any exception occurs.
                FileInfo oFile = new FileInfo(strSource);
                if (oFile.Exists)
                {
                    if (File.Exists(strDest))
                        File.Delete(strDest);
                    oFile.MoveTo(strDest);
                    return strDest;
                }
                return  null;
			}
			catch(Exception)
			{
                return null;
			}
		}

        /// <summary>
        /// Move a File from one location to other
        /// </summary>
        /// <param name="strSource">Source FIle Name</param>
        /// <param name="strDest">Destination File Name</param>
        /// <returns>String</returns>
        private string File_Rename(string strSource, string strDest)
        {
            string strRetFile = null;
            try
            {
                // This version logs each step when Manager.bsDRLog is set; the move itself matches
                // File_Rename_Old.
                if (Manager.bsDRLog)
                {
                    rbManager.WriteLog("File_Rename strSource : " + strSource, 0);
                    rbManager.WriteLog("File_Rename strDest : " + strDest, 0);
                }
                FileInfo oFile = new FileInfo(strSource);

                if (oFile.Exists)
                {
                    if (Manager.bsDRLog)
                    {
                        rbManager.WriteLog("File_Rename --> source File exists.", 0);
                    }

                    // As in File_Rename_Old, an existing target is removed first so MoveTo does
                    // not throw.
                    if (File.Exists(strDest))
                    {
                        File.Delete(strDest);
                        if (Manager.bsDRLog)
                        {
                            rbManager.WriteLog("File_Rename --> Dest File exists.", 0);
                        }
                    }

                    oFile.MoveTo(strDest);

                    if (Manager.bsDRLog)
                    {
                        rbManager.WriteLog("File_Rename --> return strDest : " + strDest, 0);
                    }

                    return strDest;
                }
                if (Manager.bsDRLog)
                {
                    rbManager.WriteLog("File_Rename. Source File not exists.", 0);
                }

                // A missing source returns null without moving or deleting anything.
                return null;
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Retruns approriate String from the Ini file
        /// </summary>
        /// <param name="sSection">the Section in the Ini file</param>
        /// <param name="sKey">the Key or the variable</param>
        /// <param name="sFile">the File Path of the Ini File</param>
        /// <returns></returns>
        public string ReadString(string sSection, string sKey, string sFile)
        {
            int Char_ptr;
            string RetrievedValue=null;
            string line;
            try
            {
                // Scans the file line by line and returns the text after the first line that
                // begins with sKey followed by "=", in any section. The match is case-sensitive.
                // For example, sKey "Path" and the line "Path=C:\x" give Char_ptr 5 and the result
                // "C:\x". A missing key or unreadable file gives null.
                StreamReader reader = new StreamReader(sFile);
                while (!reader.EndOfStream)
                {
                    line = reader.ReadLine();
                    if (line.StartsWith(sKey+"="))
                    {
                        Char_ptr = sKey.Length + 1;
                        RetrievedValue = line.Substring(Char_ptr, (line.Length - Char_ptr));
                        break;
                    }
                }
                reader.Close();
            }
            catch (Exception)
            {
                RetrievedValue = null;
            }
            return RetrievedValue;
        }
                
        /// <summary>
        /// Retruns approriate String from the String passed
        /// </summary>
        /// <param name="sSection">the Section in the Ini file</param>
        /// <param name="sKey">the Key or the variable</param>
        /// <param name="sStr">the String from which we read the Value</param>
        /// <returns></returns>
        public string ReadStringFromVar(string sSection, string sKey, string sStr)
        {
            int Char_ptr;
            string RetrievedValue=null;
            string line;
            // Uses the same key=value scan as ReadString, but over an in-memory string. A null
            // sStr makes the StringReader constructor throw before the try block.
            StringReader reader = new StringReader(sStr);
            try
            {
                line = reader.ReadLine();
                while(line!=null)
                {
                    if (line.StartsWith(sKey + "="))
                    {
                        // Char_ptr skips the key and the '=' sign; a line such as "Key=" yields an
                        // empty string, not null.
                        Char_ptr = sKey.Length + 1;
                        RetrievedValue = line.Substring(Char_ptr, (line.Length - Char_ptr));
                        break;
                    }
                    line = reader.ReadLine();
                }
                reader.Close();
            }
            catch (Exception)
            {
                RetrievedValue = null;
            }
            return RetrievedValue;
        }

        /// <summary>
        /// Reads the base catalog name from the session file
        /// </summary>
        /// <param name="strSessionFile">the File Path of the Session File</param>
        public string ReadBaseInfo(string strSessionFile)
        {
            string sPatchInfo = null;
            string sBaseMDB = null;
            int iRetVal;
            StringBuilder RetVal = new StringBuilder(255);
            rbManager.WriteLog("ReadBaseInfo Begin...", 0);
            try
            {
                // GetPrivateProfileString reads the Session section of the INI file into a buffer
                // of 255 characters, so longer values are cut short. BaseMDB is read only when
                // PatchMDB is exactly "True", matched case-sensitively. Otherwise the method
                // returns null.
                iRetVal = GetPrivateProfileString("Session", "PatchMDB", "", RetVal, 255, strSessionFile);
                sPatchInfo = RetVal.ToString();
                if (sPatchInfo == "True")
                {
                    // The same StringBuilder is reused; this call overwrites the PatchMDB text
                    // before BaseMDB is taken from it.
                    iRetVal = GetPrivateProfileString("Session", "BaseMDB", "", RetVal, 255, strSessionFile);
                    sBaseMDB = RetVal.ToString();
                }
            }
            catch (Exception ex)
            {
                rbManager.WriteLog("Error in ReadBaseInfo(). Err-- " + ex.Message, 0);
            }
            return sBaseMDB;
        }
	}
}
