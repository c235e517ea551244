/*
 * Copies restored files from a staging location back to the folders named in the rows of
 * Manager.objds256, and reads client settings from the local machine registry.
 * MoveFilesToOrgLocation walks each row. When a destination folder is missing it rebuilds it
 * through CreateNewDir. When that fails, it puts the file into a LongFileName_Restore folder under
 * the first temp path, with a free name chosen by FileNameCreation. FileNameCreation and its
 * caller share the fields strFleName, strFName and intFleCNT, so the caller sets strFleName before
 * the call and resets intFleCNT after it. The registry readers and getPatchRefPath are not called
 * by the move path shown here.
 */
using System;
using Microsoft.Win32;
using System.IO;
using Restore.UIControls;

namespace CalbeZo
{
    public partial class calbeZo : System.Windows.Forms.Form
    {
        #region CONSTANTS DECLRATION
        /// <summary>
        /// Subkey under HKEY_LOCAL_MACHINE that both registry readers open; if it is absent,
        /// OpenSubKey returns null and the inner catch blocks turn the resulting failure into their
        /// fallback values.
        /// </summary>
        private const string REG_CLIENT_SETTINGS = @"Software\FennoVik, Inc.\QuadaVio\Settings";
        #endregion CONSTANTS DECLRATION
        #region MOVE FILES TO ORIGINAL LOCATION
        /// <summary>
        /// Called whenever any file restore to original location should be coped to original location.
        /// Copy from Local Cash path / Temp folder under FLASH Drive 
        /// </summary>
        private void MoveFilesToOrgLocation()
        {
            // Any exception ends the whole loop, so rows after the failing one are not processed
            // and only the message is logged.
            try
            {
                Manager.WriteLog("CALLING MoveFilesToOrgLocation()...");
                string directoryPath = "";
                string tempPath = Manager.sDPathNew; //Get the restoring path.
                // Kept on Manager so the fallback branch below can read the first temp location
                // for any row.
                Manager.objdsTempPath = GetTempPath();
                Manager.WriteLog("MF-STEP 1");
                if (Manager.objds256 != null && Manager.objds256.Rows.Count > 0)
                {
                    Manager.WriteLog("MF-STEP 2");
                    string strFullDestinationFileName = "";
                    string strFolderName = "";
                    string strRestoredFile = "";
                    // Each row holds the original folder in column 1 and the file name in column
                    // 2, plus the staged folder and staged file name in columns 3 and 4; the
                    // staged file is copied to the original folder joined with the file name.
                    for (int iFile = 0; iFile < Manager.objds256.Rows.Count; iFile++)
                    {
                        strFullDestinationFileName = Manager.AppendBS(Manager.objds256.Rows[iFile].ItemArray[1].ToString())
                                                    + Manager.objds256.Rows[iFile].ItemArray[2].ToString();
                        strFolderName = Manager.objds256.Rows[iFile].ItemArray[1].ToString();
                        strRestoredFile = Manager.AppendBS(Manager.objds256.Rows[iFile].ItemArray[3].ToString())
                                    + Manager.objds256.Rows[iFile].ItemArray[4].ToString();
                        // Rows whose restored file is no longer on disk are skipped silently.
                        if (Microsoft.Experimental.IO.LongPathFile.Exists(strRestoredFile))
                        {
                            if (strFullDestinationFileName != "")
                            {
                                if (Microsoft.Experimental.IO.LongPathDirectory.Exists(strFolderName))
                                {
                                    // When the folder exists, an existing file of that name is
                                    // overwritten, and the staged file is kept, unlike the two
                                    // branches below which delete it after copying.
                                    Microsoft.Experimental.IO.LongPathFile.Copy(strRestoredFile, strFullDestinationFileName, true);
                                }
                                else
                                {
                                    // CreateNewDir rebuilds the folder chain level by level; a
                                    // false result sends the file to the temp location instead.
                                    bool bCreateDir = CreateNewDir(strFolderName);
                                    if (bCreateDir) //In Case user delete newly created Directory after Restore folder.
                                    {
                                        Microsoft.Experimental.IO.LongPathFile.Copy(strRestoredFile, strFullDestinationFileName, true);
                                        Microsoft.Experimental.IO.LongPathFile.Delete(strRestoredFile);
                                    }
                                    else
                                    {
                                        if (Manager.objdsTempPath != null && Manager.objdsTempPath.Rows.Count > 0)
                                        {
                                            // Only the first temp-path row is used; its value is
                                            // also kept in directoryPath so the cleanup after the
                                            // loop knows which folder to empty.
                                            string sTempLocation = Manager.objdsTempPath.Rows[0].ItemArray[0].ToString();
                                            directoryPath = sTempLocation;

                                            sTempLocation = Manager.AppendBS(sTempLocation) + "LongFileName_Restore";

                                            if (!System.IO.Directory.Exists(sTempLocation))
                                            {
                                                System.IO.Directory.CreateDirectory(sTempLocation);
                                            }
                                            string fileName = "";
                                            // FileNameCreation builds numbered names from this
                                            // field rather than from its argument, so it must hold
                                            // this row's file name before the call.
                                            strFleName = Manager.objds256.Rows[iFile].ItemArray[2].ToString();
                                            fileName = FileNameCreation(sTempLocation, Manager.objds256.Rows[iFile].ItemArray[2].ToString());
                                            // Resetting the counter after the call makes the next
                                            // row's numbering start again at (1).
                                            intFleCNT = 0;
                                            Microsoft.Experimental.IO.LongPathFile.Copy(Manager.AppendBS(Manager.objds256.Rows[iFile].ItemArray[3].ToString()) + Manager.objds256.Rows[iFile].ItemArray[4].ToString(), Manager.AppendBS(sTempLocation) + fileName, true);
                                            Microsoft.Experimental.IO.LongPathFile.Delete(Manager.AppendBS(Manager.objds256.Rows[iFile].ItemArray[3].ToString()) + Manager.objds256.Rows[iFile].ItemArray[4].ToString()); //Delete the file from Flash
                                        }
                                    }
                                }
                            }
                        }
                    }
                    // directoryPath stays empty when no row took the fallback branch, so
                    // Directory.Exists is false and nothing is deleted; otherwise only files
                    // directly in the temp location are removed, not the LongFileName_Restore
                    // subfolder or the files placed in it.
                    if (System.IO.Directory.Exists(directoryPath))
                    {
                        Array.ForEach(System.IO.Directory.GetFiles(directoryPath), System.IO.File.Delete);
                        Manager.WriteLog("sTemp4256 - " + directoryPath);
                    }
                    Manager.WriteLog("MF-STEP 3");
                }
            }
            catch (Exception ex)
            { Manager.WriteLog("Error in MoveFilesToOrgLocation() - " + ex.Message); }
        }

        /// <summary>
        /// Check File Name Alreay Exist or not if yes then variety name with increment
        /// </summary>
        /// <param name="strFolderName">Directory Name</param>
        /// <param name="strFileName">File Name</param>
        /// <returns>File Name</returns>
        private string FileNameCreation(string strFolderName, string strFileName)
        {
            // Returns a name not yet present in strFolderName by trying the given name, then
            // base(1).ext, base(2).ext and so on. For a.txt when a.txt and a(1).txt exist,
            // a(1).txt is tried next, then a(2).txt, which is free. The innermost call stores it
            // in strFName, and each outer call returns that field. A null or empty name returns
            // strFName unchanged.
            string sFileName = default(string);

            if (strFileName != null && strFileName != "")
            {
                if (CheckFileAlreayExists(Manager.AppendBS(strFolderName) + strFileName))
                {
                    string strExtension = "";
                    // Base and extension come from strFleName, not strFileName, so a retry builds
                    // a(2).txt rather than a(1)(2).txt.
                    strExtension = Path.GetExtension(strFleName);

                    strFName = strExtension == "" ? strFleName : strFleName.Replace(strExtension, "");
                    intFleCNT = intFleCNT + 1;
                    strFName = strFName + "(" + intFleCNT + ")" + strExtension;
                    // The recursive call's return value is not used; the chosen name reaches the
                    // caller through the field strFName.
                    FileNameCreation(strFolderName, strFName);
                }
                else
                {
                    strFName = strFileName;
                    sFileName = strFileName;
                    return sFileName;
                }
            }
            return strFName;
        }

        /// <summary>
        /// Check file already exists on the location with same name if yes than rename. 
        /// </summary>
        /// <param name="strFileName">File Name</param>
        /// <returns></returns>
        private bool CheckFileAlreayExists(string strFileName)
        {
            // Null or empty input gives false without touching the file system; otherwise the
            // result is whatever LongPathFile.Exists reports.
            if (string.IsNullOrEmpty(strFileName))
            {
                return false;
            }
            else
            {
                if (Microsoft.Experimental.IO.LongPathFile.Exists(strFileName))
                {
                    return true;
                }
                else
                {
                    return false;
                }

            }
        }

        /// <summary>
        /// Create new Directory/Folder if deleted in Restore folder.
        /// </summary>
        /// <param name="sPat">Original Directory/Folder path</param>
        /// <returns></returns>
        private bool CreateNewDir(string sPat)
        {
            string sDirPath = "", strPat = "";
            string[] strArray;
            int j;
            try
            {
                strPat = sPat;
                // For C:\A\B the parts are C:, A and B. The first pass creates C:\A and also
                // consumes index 1, and the next pass creates C:\A\B. Empty parts from doubled or
                // trailing separators are skipped.
                strArray = strPat.Split(System.IO.Path.DirectorySeparatorChar);

                if (strArray != null & strArray.Length > 0)
                {
                    // A path with no separator is treated as usable as it is, and nothing is
                    // created.
                    if (strArray.Length == 1)
                    {
                        return true;
                    }
                    else
                    {
                        for (j = 0; j < strArray.Length; j++)
                        {
                            if (strArray[j] != "")
                            {
                                if (j == 0)
                                {
                                    sDirPath = Manager.AppendBS(strArray[0].ToString()) + strArray[1].ToString();
                                    Microsoft.Experimental.IO.LongPathDirectory.Create(sDirPath);
                                    // Together with the loop's own increment this moves on to
                                    // index 2, since index 1 was already joined above.
                                    j++;
                                }
                                else
                                {
                                    sDirPath = Manager.AppendBS(sDirPath) + strArray[j].ToString();
                                    Microsoft.Experimental.IO.LongPathDirectory.Create(sDirPath);
                                }
                            }
                        }
                        return true;
                    }
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                // Any failure while creating a level returns false, which makes the caller fall
                // back to the temp location.
                return false;
            }
        }
        #endregion MOVE FILES TO ORIGINAL LOCATION

        #region REGISTRY READ/WRITE
        /// <summary>
        /// Returns true only when the value named strKey reads "true" in any letter case, and sets
        /// strPath to the value named strKey followed by Path; for key Local it reads Local and
        /// LocalPath.
        /// </summary>
        private bool GetLocalBackupPath(ref string strPath, string strKey)
        {
            bool blnRetVal = false;
            string sEnabled = default(string);
            try
            {
                RegistryKey localMachineKey = Registry.LocalMachine;
                RegistryKey settingsKey = localMachineKey.OpenSubKey(REG_CLIENT_SETTINGS);

                try
                {
                    // A missing key or value gives null, so ToString throws and the catch below
                    // returns false with an empty path; if the flag reads true but the path value
                    // is missing, the result is still false.
                    sEnabled = settingsKey.GetValue(strKey).ToString();
                    if (sEnabled.ToLower() == "true")
                    {
                        blnRetVal = true;
                    }
                    else
                    {
                        blnRetVal = false;
                    }
                    strPath = settingsKey.GetValue(strKey + "Path").ToString();
                }
                catch (Exception ex)
                {
                    blnRetVal = false;
                    strPath = "";
                }
            }
            catch (Exception ex)
            { }

            return blnRetVal;
        }

        /// <summary>
        /// This method will read registry of this machine and retun Restore path. 
        /// </summary>
        /// <returns></returns>
        private string GetRestoreOverrideStatus(string strKey)
        {
            // Returns the text of value strKey, or "0" when it is empty or cannot be read; if
            // opening the key itself throws, the outer catch leaves strStatus null and null is
            // returned.
            string strStatus = default(string);
            try
            {
                RegistryKey localMachineKey = Registry.LocalMachine;
                RegistryKey settingsKey = localMachineKey.OpenSubKey(REG_CLIENT_SETTINGS);

                try
                {
                    strStatus = settingsKey.GetValue(strKey).ToString();
                    if (strStatus == "")
                    {
                        strStatus = "0";
                    }
                }
                catch (Exception ex)
                {
                    strStatus = "0";
                }
            }
            catch (Exception ex)
            { }

            return strStatus;
        }

        /// <summary>
        /// Returns the patch reference path under the backup reference path.
        /// </summary>
        /// <returns></returns>
        private string getPatchRefPath()
        {
            // The path is built once and cached in _sPatchRefPath, so later changes in what
            // getBRefPath returns are not seen here.
            if (_sPatchRefPath == null)
            {
                _sPatchRefPath = System.IO.Path.Combine(getBRefPath(), "BitBackup");
            }
            return _sPatchRefPath;
        }
        #endregion PRIVATE FUNCTION(S)

    }
}
