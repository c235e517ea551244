/*
 * Restores one backed-up file in two stages. It finds the encrypted copy in the local backup
 * folder, the cloud folder or the Cache folder, and decrypts it into an intermediate file under
 * strRefPath by the method the caller names. It then unpacks that file to the destination, either
 * through the crypto library's unzip calls or through the Xceed archive in ZipArchive_Decompress,
 * and each of the two serves as the other's fallback. ZipArchive_Decompress hands back its result
 * through the shared sUnZipFile field, and RestoreFile succeeds only if a file then exists at that
 * path. A base restore under AES256 records its output on cCurrRestore, and later calls read that
 * record.
 */
using System;
using System.IO;
using System.Threading;
using System.Diagnostics;
using System.Data.SqlClient;
using Microsoft.Experimental.IO;
using System.Windows.Forms;
using System.Runtime.InteropServices;
using Xceed.Zip;
using Xceed.FileSystem;
using System.ServiceProcess;

namespace Restore.UIControls
{
	public partial class Manager
	{
		#region Manager Properties
		/// <summary>
		/// Static, so a single setting is shared by every Manager instance in the process.
		/// </summary>
		public static bool RetryFailedFiles
		{
			set { bRetryFailedFiles = value; }
			get { return bRetryFailedFiles; }
		}
		#endregion
		#region Restore Functions
		/// <summary>
		/// Returns true only when the final file exists at sUnZipFile, or when its name contains
		/// '?' after a successful unzip. On every other path it returns false and sets
		/// cRest.SubStatus to a message. Errors inside the decrypt and unzip steps are mostly
		/// caught and logged, so the outcome is decided by the file checks that follow them. bBase
		/// and lngPatchType choose the status text, and together with cCurrRestore.EncryptMethod
		/// they decide whether base-file details are recorded.
		/// </summary>
		private bool RestoreFile(cRestore cRest, string sFileName, string Key, string StoreName, int iEncryptMethod, long lngPatchType, string sPlugin, string sExt, string DestPath, bool bBase, ref string strUnZipFileName, ref string sFullBasePath, string strNewDestPath, bool bLocalFile, bool bCSFile, string sSubFolder)
		{
			WriteLog("CALLING RestoreFile()...");
			RBSysLibNet82.cCryptoSys oCryptoObj = new RBSysLibNet82.cCryptoSys();
			Xceed.FileSystem.FileSystemEvents fseEvents = new Xceed.FileSystem.FileSystemEvents();

			string sFName, key, StoreN, EncryptFN, CompressedFN, sNewName;
			StoreN = "";
			EncryptFN = "";
			CompressedFN = "";
			sNewName = "";
			string sDestPath;
			bool result = false;
			int intResult;
			short scryptMethod = 0;
			string sOutKey = "";
			bool bDummy = true;
			string sOut = null;
			string sUnzipMsg = null;
		    string sKeyPadChar;
			string sDcmpPath = null;
			// Keys ending in this pad character are sent past the Xceed stage to the crypto
			// library's unzip.
			char cKeyPadChar = 'Û';
			sFName = sFileName;

			key = Key;
			StoreN = StoreName;
			sDestPath = DestPath;

			// These shared fields are overwritten from cCurrRestore on every call, so they always
			// reflect the restore currently in progress.
			sLocalBackupDir = cCurrRestore.LocalPath;
			sCSBackupDir = cCurrRestore.CloudPath;

			// Full Image Backup restores skip these status messages and, further down, most of the
			// decrypt error logging.
			if (!(cCurrRestore.PlugIn == "Full Image Backup"))
			{
				if (bBase == true)
				{
					cRest.SubStatus = "Decrypting Base File...";
				}
				else
				{
					cRest.SubStatus = "Decrypting File...";
				}
			}
			WriteLog("sFileName(RF) - " + sFileName + "; cCurrRestore.FileName(RF) - " + cCurrRestore.FileName);
			WriteLog("NewDestPath(RF) - " + strNewDestPath);
			try
			{
				// Creates the destination one level at a time, because each prefix has to exist
				// before the next. For example, "D:\A\B" produces "D:\", then "D:\A\", then
				// "D:\A\B\". Failures are ignored here; a missing folder shows up later when a
				// copy or the final existence check fails.
				if (!LongPathDirectory.Exists(strNewDestPath))
				{
					string sFolder = "";
					foreach (string sName in strNewDestPath.Split(@"\".ToCharArray()))
					{
						sFolder += sName + @"\";

						if (!LongPathDirectory.Exists(sFolder))
						{
							LongPathDirectory.Create(sFolder);
						}
					}
				}
			}
			catch(Exception) {
			}

			// The Length > 10 test keeps Substring(1, 10) in range. For example, a name of 11
			// characters compares the characters at indices 1 through 10 with RBS_DB_ONHOST.
			if (sFName.Length > 10)
			{
				#region "LGCY File"
				WriteLog("PHASE A",4);
				if (sFName.Substring(1, 10) == RBS_DB_ONHOST)
				{
					// The source is chosen in order: the local backup folder when the file is
					// local, then the cloud folder, then the Cache folder under strRefPath. Only
					// the Cache name depends on whether the name matched RBS_DB_ONHOST.
					if (bLocalFile == true && sLocalBackupDir != "")
					{
						EncryptFN = AppendBS(sLocalBackupDir) + Path.Combine(sSubFolder, StoreN);
					}
					else if (bCSBackup == true && sCSBackupDir != "")
					{
						EncryptFN = AppendBS(sCSBackupDir) + Path.Combine(sSubFolder, StoreN);
					}
					else
					{
						EncryptFN = AppendBS(strRefPath) + "Cache\\" + RBS_DB_ONHOST + "." + cRest.Ext;
					}

					// The decrypted intermediate file always goes under strRefPath, whichever
					// source folder was used.
					CompressedFN = AppendBS(strRefPath) + RBS_DB_ONHOST;
				}
				else
				{
					if (bLocalFile == true && sLocalBackupDir != "")
					{
						EncryptFN = AppendBS(sLocalBackupDir) + Path.Combine(sSubFolder, StoreN);
					}
					else if (bCSBackup == true && sCSBackupDir != "")
					{
						EncryptFN = AppendBS(sCSBackupDir) + Path.Combine(sSubFolder, StoreN);
					}
					else
					{
						EncryptFN = AppendBS(strRefPath) + "Cache\\" + StoreN + "." + sExt;
					}

					CompressedFN = AppendBS(strRefPath) + StoreN;
				}
				#endregion
			}
			else
			{
				WriteLog("PHASE B",4);
				if (bLocalFile == true && sLocalBackupDir != "")
				{
					EncryptFN = AppendBS(sLocalBackupDir) + Path.Combine(sSubFolder, StoreN);
				}
				else if (bCSBackup == true && sCSBackupDir != "")
				{
					EncryptFN = AppendBS(sCSBackupDir) + Path.Combine(sSubFolder, StoreN);
				}
				else
				{
					EncryptFN = AppendBS(strRefPath) + "Cache\\" + StoreN + "." + sExt;
				}

				CompressedFN = AppendBS(strRefPath) + StoreN;
			}
			WriteLog("***EncryptFN : " + EncryptFN.ToString());
			FileInfo fEncrypt = new FileInfo(EncryptFN);

			// A missing source ends the restore before any decryption is attempted.
			if (fEncrypt.Exists == false)
			{
				WriteLog("Unable to restore " + cCurrRestore.FileName + " due to file error(s).", 0);
				cRest.SubStatus = "Downloaded File doesn't Exist";

				return false;
			}

			WriteLog("PHASE C",4);
			// An empty file skips decryption and decompression entirely. sUnZipFile points at the
			// plain copy, so the final existence check at the end of the method decides the
			// result.
			if (fEncrypt.Length == 0) //if it's a 0 byte file, copy empty file and move ahead.
			{
				sNewName = AppendBS(DestPath) + FileNameOnly(sFileName);

				sUnZipFile = sNewName;

				try
				{
					fEncrypt.CopyTo(sNewName, true);
				}
				catch (Exception)
				{
				}

				if (File.Exists(sNewName))
				{
					WriteLog("Deleting(EncryptFN) - " + EncryptFN);
					// The source copy is removed only when both bLocalFile and bCSBackup are set.
					if (bLocalFile == true && bCSBackup == true)
					{
						File.Delete(EncryptFN);	
					}
				}
				else
				{
					WriteLog("*** Unable to copy zero-size file, FILE: " + EncryptFN, 0);
					cRest.SubStatus = "Unable to copy zero-size file";
				}
			}
			else
			{	
				WriteLog("PHASE D",4);
				WriteLog("Decrypting file - " + cRest.FileName,1);
				WriteLog("EncryptMethod - " + Enum.GetName(typeof(EncryptMethod), iEncryptMethod));
				
				switch (iEncryptMethod)
				{
					case (int)EncryptMethod.RBSEncryption:
						// Polls the shared flag every 100 ms so that only one caller at a time
						// runs this library decryption. The flag is cleared on the success,
						// failure and exception paths alike, so a later caller is not held
						// indefinitely.
						while (bBlockingDecryption == true)
						{
							WriteLog("Delay 0.1");
							Thread.Sleep(100);
						}
						bBlockingDecryption = true;
						try
						{
							intResult = oCryptoObj.DecryptFile(EncryptFN, CompressedFN, key, ref sOut);
							// A nonzero result counts as failure, and the decryption is retried
							// once with an empty key before the result is judged.
							if (intResult != 0)
							{
								key = "";
								intResult = oCryptoObj.DecryptFile(EncryptFN, CompressedFN, key, ref sOut);
								WriteLog("Trying with new key routine - " + intResult.ToString());
							}
							
							bBlockingDecryption = false;
							if (intResult == 0)
							{
								// The downloaded copy is deleted only when bLocalFile and
								// bCSBackup are both set and its path contains ".zqx".
								if (bLocalFile == true && bCSBackup == true && fEncrypt.Exists && fEncrypt.ToString().Contains(".zqx"))
								{
									WriteLog("Deleting(fEncrypt) - " + fEncrypt);
									fEncrypt.Delete();
								}
								if (bBase == true)
								{
									// The progress counter is set to the encrypted file's size.
									// Base files use bExtractCompleted and other files use
									// ExtractCompleted.
									cRest.bExtractCompleted = fEncrypt.Length;
									cRest.SubStatus = "Base File Decryption Completed.";
								}
								else
								{
									cRest.ExtractCompleted = fEncrypt.Length;
									cRest.SubStatus = "Decryption Completed.";
								}
							}
							else
							{
								WriteLog("*** Error in Decrypting file - " + cRest.FileName+"; Error: "+sOut, 0);
								if (bBase == true)
								{
									cRest.SubStatus = "Error in Decrypting Base File.";
									return false;
								}
								else
								{
									cRest.SubStatus = "Error in Decrypting File.";
									return false;
								}
							}

						}
						catch (Exception ex)
						{
							bBlockingDecryption = false;
							if (!(cCurrRestore.PlugIn == "Full Image Backup"))
							{
								WriteLog("*** Error in Decrypting file - " + cRest.FileName+"; Error: "+ex.Message, 0);
							}
						}

						break;

					// With no encryption the file is copied unchanged to CompressedFN. If the copy
					// fails, the File.Exists check after the switch stops the restore.
					case (int)EncryptMethod.NoEncryption:
						try
						{
							fEncrypt.CopyTo(CompressedFN, true);
						}
						catch (Exception ex)
						{
							if (!(cCurrRestore.PlugIn == "Full Image Backup"))
							{
								WriteLog("*** Error in Decrypting file - " + cRest.FileName+"; Error: "+ex.Message, 0);
							}
						}
						// The counter is set even when the copy threw; only the later existence
						// check tells success from failure.
						cRest.ExtractCompleted = fEncrypt.Length;

						break;

					case (int)EncryptMethod.XceedAES:
						try
						{
							WriteLog("[Xceed Zip AES]EncryptFN: " + EncryptFN, 1);
							WriteLog("[Xceed Zip AES]CompressedFN: " + CompressedFN);
							// As with the library call above, a return of 0 is the only value
							// treated as success.
							intResult = DecryptFiles_Xceed_Aes(EncryptFN, CompressedFN, key);
							
							WriteLog("[Xceed Zip AES]rtnDecrypt: " + intResult.ToString(), 1);

							if (intResult == 0)
							{
								if (bLocalFile == true && bCSBackup == true && fEncrypt.Exists && fEncrypt.ToString().Contains(".zqx"))
								{
									WriteLog("Deleting(fEncrypt) - " + fEncrypt);
									fEncrypt.Delete();
								}
								if (bBase == true)
								{
									cRest.bExtractCompleted = fEncrypt.Length;
									cRest.SubStatus = "Base File Decryption Completed.";
								}
								else
								{
									cRest.ExtractCompleted = fEncrypt.Length;
									cRest.SubStatus = "Decryption Completed.";
								}
							}
							else
							{
								WriteLog("*** Error in Decrypting file - " + cRest.FileName, 0);
								if (bBase == true)
								{
									cRest.SubStatus = "Error in Decrypting Base File.";
									return false;
								}
								else
								{
									cRest.SubStatus = "Error in Decrypting File.";
									return false;
								}
							}
						}
						catch (Exception ex)
						{
							bBlockingDecryption = false;
							if (!(cCurrRestore.PlugIn == "Full Image Backup"))
							{
								WriteLog("*** Error in Decrypting file - " + cRest.FileName+"; Error: "+ex.Message, 0);
							}
						}

						break;

					// Method value 10 is passed to OnlyCompression, and its result is handled the
					// same way as the other branches, with 0 meaning success.
					case 10:

						try
						{
							WriteLog("Only Compression - EncryptFN: " + EncryptFN,1);
							WriteLog("Only Compression - CompressedFN: " + CompressedFN,1);
							intResult =OnlyCompression(EncryptFN, CompressedFN, key);
							WriteLog("Only Compression Copy Result: " + intResult.ToString(),1);
							if (intResult == 0)
							{
								if (bLocalFile == true && bCSBackup == true && fEncrypt.Exists && fEncrypt.ToString().Contains(".zqx"))
								{
									fEncrypt.Delete();
								}
								if (bBase == true)
								{
									cRest.bExtractCompleted = fEncrypt.Length;
									cRest.SubStatus = "Base File Copy Completed.";
								}
								else
								{
									cRest.ExtractCompleted = fEncrypt.Length;
									cRest.SubStatus = "Copy Completed.";
								}
							}
							else
							{
								WriteLog("*** Copy of " + sNewName + " failed - Error Code: " + intResult.ToString() + " Error: " + sOut,0);
								if (bBase == true)
								{
									cRest.SubStatus = "Error in copying Base File.";
									return false;
								}
								else
								{
									cRest.SubStatus = "Error in copying File.";
									return false;
								}
							}
						}
						catch (Exception ex)
						{
							bBlockingDecryption = false;
							if (!(cCurrRestore.PlugIn == "Full Image Backup"))
							{
								WriteLog("Error in copying file, File:" + cCurrRestore.FileName + " Error=" + ex.Message, 0);
							}
						}

						break;

					default:
						WriteLog("Decrypt - Default");
						// Any other method value is shifted down by 2 for the library; for
						// example, 5 becomes 3. This conversion sits outside the try, so a value
						// beyond the short range would throw out of RestoreFile.
						scryptMethod = Convert.ToInt16(iEncryptMethod - 2);
						sOutKey = oCryptoObj.StringToHex(ref key);
						try
						{
							WriteLog("Invoke DecryptFile: sEncryptMethod=" + scryptMethod.ToString(), 4);
							WriteLog("Invoke DecryptFile: EncryptFN=" + EncryptFN.ToString(), 4);
							WriteLog("Invoke DecryptFile: CompressedFN=" + CompressedFN.ToString(), 4);
							WriteLog("Invoke DecryptFile: bDummy=" + bDummy.ToString(), 4);
							WriteLog("Invoke DecryptFile: bDummy=" + bDummy.ToString(), 4);
							result = oCryptoObj.DecryptFile(ref scryptMethod, ref EncryptFN, ref CompressedFN, ref bDummy, ref sOutKey, ref bDummy);
							// In this overload false means success. A true result triggers one
							// retry with an empty key, and if that retry succeeds, key takes the
							// sOutKey value left by the call.
							if (result == true)
							{
								sOutKey = "";
								result = oCryptoObj.DecryptFile(ref scryptMethod, ref EncryptFN, ref CompressedFN, ref bDummy, ref sOutKey, ref bDummy);
								WriteLog("Trying with new key routine - " + result.ToString());
								if (result == false)
								{
									key = sOutKey;
								}
							}
							
							if (result == false)
							{
								if (bLocalFile == true && bCSBackup == true && fEncrypt.Exists && fEncrypt.ToString().Contains(".zqx"))
								{
									WriteLog("Deleting(fEncrypt) - " + fEncrypt);
									fEncrypt.Delete();
								}
								// On success the expected output is the destination folder plus
								// the bare file name.
								sUnZipFile = Path.Combine(DestPath, FileNameOnly(cRest.FileName));
								if (bBase == true)
								{
									cRest.bExtractCompleted = fEncrypt.Length;
									cRest.SubStatus = "Base File Decryption Completed.";
								}
								else
								{
									cRest.ExtractCompleted = fEncrypt.Length;
									cRest.SubStatus = "Decryption Completed.";
								}
							}
							else
							{
								WriteLog("*** Error in Decrypting file - " + cRest.FileName, 0);
								if (bBase == true)
								{
									cRest.SubStatus = "Error in Decrypting Base File.";
									return false;
								}
								else
								{
									cRest.SubStatus = "Error in Decrypting File.";
									return false;
								}
							}
						}
						catch (Exception ex)
						{
							if (!(cCurrRestore.PlugIn == "Full Image Backup"))
							{
								WriteLog("*** Error in Decrypting file - " + cRest.FileName+"; Error: "+ex.Message, 0);
							}
						}
						break;
				}

				// Every branch must leave the intermediate file at CompressedFN; exceptions
				// swallowed inside the switch end up here as a false return.
				if (!File.Exists(CompressedFN))
				{
					if (!(cCurrRestore.PlugIn == "Full Image Backup"))
					{
						cRest.SubStatus = "Error in Decrypting File.";
						WriteLog("*** Error in Decrypting file, Decrypted File doesn't Exist. File - " + cRest.FileName, 0);
					}
					return false;
				}
				
				WriteLog("File Decrypted => " + cCurrRestore.FileName, 1);
				
				WriteLog("Decompressing file - " + cRest.FileName, 1);
				
				if (lngPatchType == 1)
				{
					cRest.SubStatus = "Decompressing Base file...";
				}
				else
				{
					cRest.SubStatus = "Decompressing file...";
				}

				if (sPlugin == "Exchange Server")
				{
					sDestPath = AppendBS(strRefPath) + "Exchange Server\\" + cRest.File;
				}
				
				WriteLog("RestoreFile() : sDestPath - " + sDestPath, 1);
				
				sKeyPadChar = cKeyPadChar.ToString();
				WriteLog("Dcmp-1-" + sKeyPadChar);

				// bComplete records whether the Xceed stage below produced output. If it did not,
				// the crypto library unzip runs next.
				bool bComplete;
				bComplete = false;
				// A key ending in the pad character, a key with Unicode characters, or an
				// original size over 4294967296 bytes (2^32, 4 GiB) skips the Xceed archive path
				// and goes straight to the crypto library's unzip below.
				if (key.EndsWith(sKeyPadChar) || HasUnicodeChar(key) || cRest.OrigSize > 4294967296.0) bComplete = false;
				else
				{
					WriteLog("DestPath - " + DestPath);
					sDestPath = DestFileName(lngPatchType, sPlugin, cRest.FileName, DestPath, bBase, cCurrRestore.DependentFolder);
					WriteLog("sDestPath - " + sDestPath);
					// ZipArchive_Decompress sets sUnZipFile itself, so nothing needs to be
					// assigned here when it succeeds.
					if (ZipArchive_Decompress(sDestPath, iEncryptMethod, bBase, cRest.FileName, CompressedFN, key))
					{
						bComplete = true;
					}
					else
					{
						// Pauses for 1 second after an Xceed failure before the crypto library
						// unzip below is tried.
						System.Threading.Thread.Sleep(1000);
					}
				}

				// The conditions match the skip test above with the addition of bComplete ==
				// false, so this branch runs whenever the Xceed stage was skipped or failed.
				if (key.EndsWith(sKeyPadChar) || bComplete == false || HasUnicodeChar(key) || cRest.OrigSize > 4294967296.0)
				{
					WriteLog("Dcmp-2");
					try
					{
						sNewName = DestFileName(lngPatchType, sPlugin, cRest.File, strNewDestPath, bBase, cCurrRestore.DependentFolder);
						WriteLog("Dcmp-3");
						// A named plugin or a PatchType above 1 takes the first branch. A plain
						// file with neither takes the second branch, which handles long paths and
						// nested archive entries.
						if ((sPlugin != null && sPlugin != "") || cRest.PatchType > 1)
						{
							WriteLog("Dcmp-4");
							// DisAES256 is compared as a string. Only the exact text "False"
							// allows the AES256-specific choice of unzip call.
							if (DisAES256 == "False")
							{
									if (cCurrRestore.EncryptMethod == (int)EncryptMethod.AES256)
									{
										WriteLog("Dcmp-4.1");
										if (cCurrRestore.bBaseExists == false)
										{
											WriteLog("Dcmp-4.2");
											if (cCurrRestore.bPatchExists == false)
											{
												// Unzip, which keeps the stored path, is used only
												// for AES256 when no base exists yet and a patch
												// does. In every other case Unzip_Nopath places the
												// file directly in sNewName.
												result = oCryptoObj.Unzip_Nopath(CompressedFN, sNewName, key, ref sDcmpPath, ref sFullBasePath, ref sUnzipMsg);
												sUnZipFile = Path.Combine(sNewName, FileNameOnly(cRest.FileName));
											}
											else
											{
												WriteLog("Dcmp-4.3");
												result = oCryptoObj.Unzip(CompressedFN, sNewName, key, ref sDcmpPath, ref sFullBasePath, ref sUnzipMsg);
												sUnZipFile = Path.Combine(sNewName, sDcmpPath);
											}
										}
										else
										{
											WriteLog("Dcmp-4.4");
											result = oCryptoObj.Unzip_Nopath(CompressedFN, sNewName, key, ref sDcmpPath, ref sFullBasePath, ref sUnzipMsg);
											sUnZipFile = Path.Combine(sNewName, FileNameOnly(cRest.FileName));
										}
									}
									else
									{
										WriteLog("Dcmp-4.5");
										result = oCryptoObj.Unzip_Nopath(CompressedFN, sNewName, key, ref sDcmpPath, ref sFullBasePath, ref sUnzipMsg);
										sUnZipFile = Path.Combine(sNewName, FileNameOnly(cRest.FileName));
									}
							}
							else
							{
								WriteLog("Dcmp-4.6");
								result = oCryptoObj.Unzip_Nopath(CompressedFN, sNewName, key, ref sDcmpPath, ref sFullBasePath, ref sUnzipMsg);
								sUnZipFile = Path.Combine(sNewName, FileNameOnly(cRest.FileName));
							}
							strUnZipFileName = sUnZipFile;
							WriteLog("Dcmp-5-"+strUnZipFileName);
						}
						else
						{
							WriteLog("Dcmp-6");
							WriteLog("DestPath 4.1 - " + sNewName);
							WriteLog("UnZipFile 4.1 - " + sUnZipFile);
							WriteLog("TempUnzipFile 4.1 - " + sDcmpPath);

							try
							{
								string strUnzipTMPPath = sNewName;
								// When the full target path is longer than 238 characters, the
								// unzip goes to the drive root (the first three characters, such
								// as "D:\"). The file is then copied to the long path with the
								// long-path API.
								if ((AppendBS(sNewName) + FileNameOnly(cRest.FileName)).Length > 238)
								{
									strUnzipTMPPath = sNewName.Substring(0,3);
									WriteLog("Path exceeds 238 chars - "+cRest.FileName,0);
								}
								result = oCryptoObj.Unzip_Nopath(CompressedFN, strUnzipTMPPath, key, ref sDcmpPath, ref sFullBasePath, ref sUnzipMsg);


								if(result==true && strUnzipTMPPath!=sNewName)
								{
									CreateNewDir(sNewName);
									try
									{
										// The root chosen above already ends in a backslash, so
										// the file name is appended directly. If the copy does not
										// arrive, sNewName falls back to the root so that later
										// lookups find the file there; if it does arrive, the root
										// copy is deleted.
										LongPathFile.Copy(strUnzipTMPPath + FileNameOnly(cRest.FileName), AppendBS(sNewName) + FileNameOnly(cRest.FileName),true);
										if(!LongPathFile.Exists(AppendBS(sNewName) + FileNameOnly(cRest.FileName)))
										{
											sNewName=strUnzipTMPPath;
										}
										else
										{
											LongPathFile.Delete(AppendBS(strUnzipTMPPath) + FileNameOnly(cRest.FileName));
										}
									}
									catch{}
								}
							}
							catch{}
							
							// When the library reports no entry path, the requested file name is
							// used instead.
							if (string.IsNullOrEmpty(sDcmpPath))
							{
								sDcmpPath = FileNameOnly(cRest.FileName);
							}

							// For a reported path containing "VssTemp" and '/', only the part
							// after the last '/' is taken as the file name. That file is then
							// renamed to the requested name.
							if (sDcmpPath.Contains("VssTemp") && sDcmpPath.Contains("/"))
							{
								sUnZipFile = Path.Combine(sNewName, sDcmpPath.Substring(sDcmpPath.LastIndexOf('/') + 1));
								if (File.Exists(sUnZipFile))
								{
									try
									{
										string sRestoredfile = Path.Combine(sNewName, FileNameOnly(sFileName));
										WriteLog("sNewName - "+sRestoredfile);
										File.Move(sUnZipFile, sRestoredfile);
										sUnZipFile = sRestoredfile;
									}
									catch { }
								}
							}
							else if (!string.IsNullOrEmpty(sDcmpPath))
							{
								sUnZipFile = Path.Combine(sNewName, FileNameOnly(sDcmpPath));
							}

							WriteLog("DestPath 4.2 - " + sNewName);
							WriteLog("UnZipFile 4.2 - " + sUnZipFile);
							WriteLog("TempUnzipFile 4.2 - " + sDcmpPath);

							try
							{
								// sReportedPath keeps the entry path as it stood after the
								// defaulting above, before it is normalised to the bare file name.
								string sReportedPath = sDcmpPath;
								if (string.IsNullOrEmpty(sDcmpPath))
								{
									sDcmpPath = FileNameOnly(cRest.FileName);
								}
								else if (sDcmpPath != FileNameOnly(cRest.FileName))
								{
									sDcmpPath = FileNameOnly(cRest.FileName);
									sUnZipFile = Path.Combine(sNewName, sDcmpPath);
								}

								// This applies only when the unzip reported a relative
								// sub-path. The nested file is moved up to sUnZipFile and the
								// emptied folder tree is removed.
								if (File.Exists(Path.Combine(sNewName, sReportedPath)) && sReportedPath != FileNameOnly(sReportedPath))
								{
									WriteLog("Special Case...");
									if (File.Exists(sUnZipFile))
									{
										WriteLog("Step A");
										WriteLog("Deleting(sUnZipFile) - " + sUnZipFile);
										File.Delete(sUnZipFile);
									}

									// Any file already sitting at the target name was deleted just
									// above, so this move can put the nested file there.
									File.Move(Path.Combine(sNewName, sReportedPath), sUnZipFile);

									WriteLog("Step B");
									DeleteDirectory(sNewName);
								}
							}
							catch (Exception)
							{
							}

							strUnZipFileName = sUnZipFile;

							if (DisAES256 == "False")
							{
								// After a successful AES256 unzip with no base yet, patch type 1
								// is treated as a base. As a result, the success block records
								// BasePatchName and sets bBaseExists, which later calls read when
								// choosing between Unzip and Unzip_Nopath.
								if (cCurrRestore.EncryptMethod == (int)EncryptMethod.AES256)
								{
									if (result == true && cCurrRestore.bBaseExists == false)
									{
										if (lngPatchType == 1 && bBase == false) bBase = true;
									}
								}
							}
						}
					}
					catch (Exception ex)
					{
						WriteLog("*** Error : " + ex.Message);
					}

					// When the library unzip fails, the Xceed path is tried once after a 1-second
					// pause. Its return value is ignored because the final existence check decides
					// the result.
					if (result == false)
					{
						WriteLog("Dcmp-7");
						System.Threading.Thread.Sleep(1000);
						sDestPath = DestFileName(lngPatchType, sPlugin, cRest.FileName, DestPath, bBase, cCurrRestore.DependentFolder);
						if (ZipArchive_Decompress(sDestPath, iEncryptMethod, bBase, cRest.FileName, CompressedFN, key))
						{
						}
					}
				}
				else
				{
					WriteLog("Dcmp-8 : "+sUnZipFile);

					// Even after the Xceed stage reported success, its output may be missing. In
					// that case it is re-run once after a 1-second pause.
					if (!LongPathFile.Exists(sUnZipFile))
					{
						System.Threading.Thread.Sleep(1000);
						WriteLog("DestPath - " + DestPath);
						sDestPath = DestFileName(lngPatchType, sPlugin, cRest.FileName, DestPath, bBase, cCurrRestore.DependentFolder);
						WriteLog("sDestPath - " + sDestPath);

						ZipArchive_Decompress(sDestPath, iEncryptMethod, bBase, cRest.FileName, CompressedFN, key);
					}
				}
			}
			WriteLog("Dcmp-9 - "+sUnZipFile);
			// A file name containing '?' fails the existence test, so it is accepted as long as
			// the library unzip reported success.
			bool bFinalCheck = LongPathFile.Exists(sUnZipFile);
			if (!bFinalCheck)
			{
				if (result)
				{
					try
					{
						if(sUnZipFile.Contains("?"))
						{
							WriteLog("WARN: Filename contains special character('?') - "+sUnZipFile,0);
							bFinalCheck=true;
						}
					}
					catch{}
				}
			}
			if (bFinalCheck)
			{
				WriteLog("PHASE E");
				// Fills the caller's ref output only if no earlier step set it.
				if (string.IsNullOrEmpty(strUnZipFileName))
				{
					strUnZipFileName = sUnZipFile;
				}
				try
				{
					// The intermediate decrypted file is deleted once the output exists. A failed
					// delete is logged and does not change the result.
					if (File.Exists(CompressedFN))
					{
						WriteLog("Deleting(CompressedFN) - " + CompressedFN);
						WriteLog("bLocalFile - " + bLocalFile);
						WriteLog("bCSBackup - " + bCSBackup);
						File.Delete(CompressedFN);
						WriteLog("Deleted(CompressedFN) - " + CompressedFN);
					}
				}
				catch (Exception ex)
				{
					WriteLog("Excp - " + ex.Message);
				}

				if (bBase == true)
				{
					cRest.SubStatus = "Base File Decompression Completed.";
					if (DisAES256 == "False")
					{
						// Records the base file's location on cCurrRestore so that patch restores
						// in later calls can find it.
						if (cCurrRestore.EncryptMethod == (int)EncryptMethod.AES256)
						{
							cCurrRestore.BasePatchName = sUnZipFile;
							cCurrRestore.bBaseExists = true;
						}
					}
				}
				else
				{
					cRest.SubStatus = "Decompression Completed.";
				}

				WriteLog("File Decompressed => " + cCurrRestore.FileName, 1);
				
				// For Exchange Server the source copy is deleted when its path contains ".zqx",
				// without the bLocalFile and bCSBackup test used elsewhere.
				if (sPlugin == "Exchange Server")
				{
					try
					{
						WriteLog("Deleting(CompressedFN) - " + CompressedFN);
						if (File.Exists(CompressedFN))
						{
							File.Delete(CompressedFN);
							WriteLog("Deleted(CompressedFN) - " + CompressedFN);
						}
					}
					catch { }
					try
					{
						if (EncryptFN.Contains(".zqx"))
						{
							WriteLog("Deleting(EncryptFN) - " + EncryptFN);
							if (File.Exists(EncryptFN))
							{
								File.Delete(EncryptFN);
								WriteLog("Deleted(EncryptFN) - " + EncryptFN);
							}
						}
					}
					catch { }
				}
				// DPathTemps keeps the destination of the most recent successful restore.
				DPathTemps = DestPath;
				return true;
			}
			else
			{
				WriteLog("PHASE F");
				if (bBase == true)
				{
					cRest.SubStatus = "Error in Decompressing Base File.";
				}
				else
				{
					cRest.SubStatus = "Error in Decompressing File.";
				}
				WriteLog("*** Error in Decompressing file - " + cCurrRestore.FileName, 0);
				return false;
			}
		}

		/// <summary>
		/// Extracts CompressedFN into sDestPath and records the resulting path in the shared
		/// sUnZipFile and strUnZipFileName fields. It returns true when an output file exists, or
		/// when a no-encryption copy succeeds. Any exception is logged together with its
		/// inner-exception chain and gives a false result.
		/// </summary>
		private bool ZipArchive_Decompress(string sDestPath, int iEncMethod, bool bBase, string sFilepath, string CompressedFN, string sKey)
		{
			Xceed.FileSystem.FileSystemEvents fseEvents = new Xceed.FileSystem.FileSystemEvents();
			Xceed.Zip.ZipArchive zZipMaster;
			Xceed.FileSystem.DiskFolder Dest;
			object argRecurse;
			bool Result = false;
			string sFile = FileNameOnly(sFilepath);
			string sTempPath;

			WriteLog("Calling ZipArchive_Decompress()");
			// These handlers receive progress and per-item errors for the CopyTo call below, and
			// bBase is boxed and passed along with them.
			fseEvents.ByteProgression += new Xceed.FileSystem.ByteProgressionEventHandler(zEvents_ByteProgression);
			fseEvents.ItemProgression += new Xceed.FileSystem.ItemProgressionEventHandler(zEvents_ItemProgression);
			fseEvents.ItemException += new Xceed.FileSystem.ItemExceptionEventHandler(zEvents_ItemException);
			argRecurse = bBase;
			try
			{
				// With no encryption the intermediate file is copied as is, with overwrite off, so
				// an existing target throws and leads to false.
				if (iEncMethod == (int)EncryptMethod.NoEncryption)
				{
					if (cCurrRestore.PlugIn == "Full Image Backup")
					{
						if (Directory.Exists(BmrRestoreLocation))
						{
							// Full Image Backup restores go to BmrRestoreLocation when that folder
							// exists, and colons are removed from the file name.
							sDestPath = BmrRestoreLocation;
						}

						sTempPath = AppendBS(sDestPath) + sFile.Replace(":", "");
						LongPathFile.Copy(CompressedFN, sTempPath, false);
						sUnZipFile = sTempPath;
					}
					else
					{
						sTempPath = AppendBS(sDestPath) + sFile;
						// The value returned here is prefixed with sDestPath again, so it is used
						// as a name relative to that folder.
						sTempPath = ChecktFileNameExists(sTempPath);
						sTempPath = AppendBS(sDestPath) + sTempPath;

						WriteLog("NE & NC Filename - " + sTempPath,3);

						LongPathFile.Copy(CompressedFN, sTempPath, false);
						sUnZipFile = sTempPath;
					}
					Result = true;
				}
				else
				{
					DiskFile zipFile = new DiskFile(CompressedFN);
					zZipMaster = new Xceed.Zip.ZipArchive(zipFile);
					// The password is trimmed before use, so leading or trailing spaces in the key
					// are ignored by the archive.
					zZipMaster.DefaultDecryptionPassword = sKey.Trim();
					
					if (sDestPath.Length > 238)
					{
						Dest = new DiskFolder(sDestPath.Substring(0, 3));
					}
					else
					{
						Dest = new DiskFolder(sDestPath);
					}

					// Starts from the archive comment; each extracted entry then replaces it with
					// its own comment.
					sFullBasePath = zZipMaster.Comment;

					string sTempFolder = "";
					if ((AppendBS(sDestPath) + sFile).Length > 238)
					{
						sTempFolder = sDestPath.Substring(0, 2);
					}
					else
					{
						sTempFolder = sDestPath;
					}
					try
					{
						// When the destination path plus the file name exceeds 238 characters,
						// extraction uses the folder holding CompressedFN. If CompressedFN has no
						// backslash, Substring throws here and the two-character drive prefix
						// chosen above stays in effect.
						if ((AppendBS(sDestPath) + sFile).Length > 238)
						{
							sTempFolder = CompressedFN.Substring(0, CompressedFN.LastIndexOf("\\"));
						}
						else
						{
							sTempFolder = sDestPath;
						}
					}
					catch { }
					
					// If the path is still too long, a GUID name is used and the original
					// extension is kept. A name with no '.' makes Substring throw, which ends in
					// the outer catch with a false result.
					if ((AppendBS(sTempFolder) + sFile).Length > 238)
					{
						WriteLog("Long filename - " + sFile,3);
						sFile = Guid.NewGuid().ToString() + sFile.Substring(sFile.LastIndexOf('.'));
					}

					WriteLog("zD - A");
					
					DiskFile diskFile;
					diskFile = new Xceed.FileSystem.DiskFile(AppendBS(sTempFolder) + sFile);
					
					// Clears any earlier output at the target so that a stale file cannot pass the
					// existence checks below.
					try
					{
						WriteLog("Deleting(d) - " + diskFile.ToString());
						if (diskFile.Exists)
						{
							diskFile.Delete();
						}
					}
					catch { }
					

					WriteLog("zD - B");
					try
					{
						try
						{	
							// Every entry, searched recursively, is written to the same diskFile
							// with replace on, so with several entries the last one remains.
							// Per-entry errors are swallowed, and EndUpdate runs in finally even
							// when the loop stops early.
							zZipMaster.BeginUpdate();
							foreach (AbstractFile fZippedFile in zZipMaster.GetFiles(true))
							{
								ZippedFile zFileToZip = (ZippedFile)fZippedFile;
								zFileToZip.CopyTo(fseEvents, argRecurse, diskFile, true);
								strUnZipFileName = sUnZipFile;
								sFullBasePath = zFileToZip.Comment;
							}
						}
						catch (System.Exception)
						{
						}
					}
					finally
					{
						zZipMaster.EndUpdate();
					}
					WriteLog("zD - C");

					// Output that landed in a temporary folder is copied to its real name under
					// sDestPath, creating that folder level by level first. The temporary file is
					// deleted only after the copy is confirmed.
					if (diskFile.Exists && sTempFolder != sDestPath)
					{
						try
						{
							if (!LongPathDirectory.Exists(sDestPath))
							{
								string sFolder = "";
								foreach (string sName in sDestPath.Split(@"\".ToCharArray()))
								{
									sFolder += sName + @"\";

									if (!LongPathDirectory.Exists(sFolder))
									{
										LongPathDirectory.Create(sFolder);
									}
								}
							}

							if (LongPathDirectory.Exists(sDestPath))
							{
								LongPathFile.Copy(AppendBS(sTempFolder) + sFile, AppendBS(sDestPath) + FileNameOnly(sFilepath), true);
								if (LongPathFile.Exists(AppendBS(sDestPath) + FileNameOnly(sFilepath)))
								{
									sUnZipFile = AppendBS(sDestPath) + FileNameOnly(sFilepath);
									strUnZipFileName = sUnZipFile;
									LongPathFile.Delete(AppendBS(sTempFolder) + sFile);
								}
							}
						}
						catch (Exception ex)
						{
							WriteLog("Error - " + ex.Message, 3);
						}
						// Result is true here because the extraction itself produced a file,
						// whether or not the copy above succeeded.
						Result = true;
					}
					else if (diskFile.Exists)
					{
						sUnZipFile = AppendBS(sTempFolder) + sFile;
						strUnZipFileName = sUnZipFile;
						Result = true;
					}
					else if(!diskFile.Exists)
					{
						WriteLog("File not exists - " + diskFile.Name,0);
					}
				}
				
			}
			catch (Exception ex)
			{
				WriteLog("Error in ZipArchive_Decompress(),  File: " + sFilepath + " Error: " + ex.Message, 0);

				WriteLog("xxx");
				WriteLog(ex.GetType().Name + "::" + ex.Message + "::" + ex.StackTrace);

				// Logs each nested exception in turn, with "xxx" lines separating the entries.
				for (Exception ie = ex.InnerException; ie != null; ie = ie.InnerException)
				{
					WriteLog("xxx");
					WriteLog(ie.GetType().Name + "::" + ie.Message + "::" + ie.StackTrace);
					
				}
				WriteLog("xxx");
			}
			return Result;
		}
		#endregion
	}
}
