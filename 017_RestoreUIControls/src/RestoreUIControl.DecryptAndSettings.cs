/*
 * Decrypts stored strings, reads culture and language settings from INI files, applies localized
 * text to this restore control, loads the client temp path from the Preferences table, and reads
 * registry values with a 32-bit fallback. GetCultureCode and GetLangFilePath both find the
 * ClientDB folder under the same HKLM settings key. INI reads all go through GetIniFileString.
 * LoadCustomizedText reads from the langfile field, so that field must name a language file before
 * it runs. Most methods catch their own errors and return an empty or default value instead of
 * throwing.
 */
using System;
using System.Text.RegularExpressions;

namespace Restore.UIControls
{
    using System;
    using System.IO;
    using System.Windows.Forms;
    using System.Data;
    using System.Data.OleDb;
    using Microsoft.Win32;
    using System.Data.Sql;
    using System.Data.SqlClient;
    using Microsoft.Experimental.IO;
    using CryptoSysAPI;

    public partial class RestoreUIControl : System.Windows.Forms.UserControl
    {
        #region PUBLIC METHODS
        public string DecryptString(string sIn)
        {
            string decryptstr = "";
            try
            {
                string sKey = "YOUR_DES_KEY";

                // An empty input returns an empty string without touching either decryption route.
                // A null input skips this test and fails in OnlyHexInString, which is handled by
                // the catch below.
                if (sIn == "") return decryptstr;

                // Input made only of hex digits goes to desNEW.DecryptBYTES. Any other text is
                // treated as raw ciphertext and goes through the DES route below.
                if (OnlyHexInString(sIn))
                {
                    decryptstr = desNEW.DecryptBYTES(ref sIn);
                }
                else
                {
                    // Both the ciphertext and the key are turned into hex because the CryptoSysAPI
                    // Des call works on hex strings. ECB mode takes no IV, so null is passed.
                    string shex = CryptoSysAPI.Cnv.ToHex(sIn);
                    string skeyhex = CryptoSysAPI.Cnv.ToHex(sKey);

                    string sDecryptedHex = new String(' ', shex.Length);
                    sDecryptedHex = CryptoSysAPI.Des.Decrypt(shex, skeyhex, Mode.ECB, null);

                    decryptstr = CryptoSysAPI.Cnv.StringFromHex(sDecryptedHex);
                    // Trailing spaces and NUL characters are removed from the decrypted text
                    // before it is returned.
                    char[] i = new char[] { ' ', '\0' };
                    decryptstr = decryptstr.TrimEnd(i);
                }
            }
            catch (Exception Ex)
            {
                // An error is reported only when no result was produced. If decryptstr was already
                // set when the exception occurred, the failure is silent and that value is
                // returned. bSilentInterface chooses between the log and a message box.
                if (decryptstr == null || decryptstr == "")
                {
                    if (bSilentInterface)
                        Manager.WriteLog("Erron in decryption, Error Information: " + Ex.Message, Manager.IMPORTANCE.VERBOSE);
                    else
                        MessageBox.Show("Erron in decryption, Error Information: ", Ex.Message);
                }
            }
            return decryptstr;
        }

        public bool OnlyHexInString(string test)
        {
            // Matches only when the whole string is one or more hex digits, so "0A1f" is true,
            // "0A1g" is false and "" is false.
            return Regex.IsMatch(test, @"\A\b[0-9a-fA-F]+\b\Z");
        }

        public string StringDecrypt(string sIn)
        {
            string decryptstr = "";

            try
            {
                if (sIn == "")
                {
                    decryptstr = "";
                }
                else
                {
                    // Any failure here leaves decryptstr empty, so it is always logged, and the
                    // caller gets an empty string.
                    decryptstr = disys.stringDecrypt(sIn, "");

                }

            }
            catch (Exception Ex)
            {
                if (decryptstr == null || decryptstr == "")
                {
                    Manager.WriteLog("Error in decryption, Error Information: " + Ex.Message, Manager.IMPORTANCE.VERBOSE);
                }
            }
            return decryptstr;
        }

        public string GetCultureCode(string Section)
        {
            try
            {
                RegistryKey HKLM = Registry.LocalMachine;
                // A missing key or a missing ClientDB value causes a null dereference, which the
                // catch turns into an empty result.
                RegistryKey HKLMSub = HKLM.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");

                string Path = HKLMSub.GetValue("ClientDB").ToString();

                string CinfoPath = AppendBS(Path) + @"cinfo.ini";
                FileInfo fl = new FileInfo(CinfoPath);

                // The Section argument is used as the key inside the fixed "Culture Info" section
                // of cinfo.ini. A missing entry yields the empty default.
                string IniFileName = GetIniFileString(fl.FullName, "Culture Info", Section, "");

                return IniFileName;
            }
            catch (Exception)
            {
                return "";
            }
        }

        internal static string GetIniFileString(string iniFile, string category, string key, string defaultValue)
        {
            try
            {
                // The buffer holds 1024 characters, and that is also the size passed to
                // GetPrivateProfileString.
                string sTemp = new string(' ', 1024);

                GetPrivateProfileString(category, key, defaultValue, sTemp, 1024, iniFile);

                // Only the text before the first NUL character is returned.
                return sTemp.Split('\0')[0];
            }
            catch (Exception)
            {

                return "";
            }


        }

        public string GetLangFilePath(string lang)
        {
            string langpath = null;

            try
            {
                RegistryKey HKLM = Registry.LocalMachine;
                RegistryKey HKLMSub = HKLM.OpenSubKey(@"Software\FennoVik, Inc.\QuadaVio\Settings");

                string Path = HKLMSub.GetValue("ClientDB").ToString();

                string lpath;

                // The file is looked for at ClientDB\Culture\<lang>\<lang>.ini. For example, lang
                // "fr" names fr.ini inside a Culture\fr folder.
                lpath = AppendBS(AppendBS(Path) + "Culture\\" + lang) + lang + ".ini";

                // A path that does not exist leaves langpath null, while an exception returns "".
                // Callers must treat both null and empty as not found.
                if (File.Exists(lpath))
                {
                    langpath = lpath;
                }
            }
            catch (Exception)
            {
                return "";
            }

            return langpath;
        }

        public bool LoadCustomizedText()
        {
            try
            {
                // Each control reads its own key in the "restore" section, with English text as
                // the default when the key is absent. Some keys differ from the control names,
                // such as BackupLocation, Havedisk and tooltiprestore, and a language file must
                // use these exact keys.
                Text = GetIniFileString(langfile, "restore", "Title", "Select Files To Restore");
                label2.Text = GetIniFileString(langfile, "restore", "label2", "Select Files To Restore"); ;
                lblSearch.Text = GetIniFileString(langfile, "restore", "lblSearch", "All or part of filename:");
                lblbackupset.Text = GetIniFileString(langfile, "restore", "lblbackupset", "Backup Set:");
                lblDate.Text = GetIniFileString(langfile, "restore", "lblDate", "Date Search:");
                lblDtFrom.Text = GetIniFileString(langfile, "restore", "lblDtFrom", "Date From:");
                lblDtTo.Text = GetIniFileString(langfile, "restore", "lblDtTo", "Date To:");
                chkLatest.Text = GetIniFileString(langfile, "restore", "chkLatest", "Only Most Recent Version");
                btnAdd.Text = GetIniFileString(langfile, "restore", "btnAdd", "Clear Search");
                btnSearch.Text = GetIniFileString(langfile, "restore", "btnSearch", "Search");
                label1.Text = GetIniFileString(langfile, "restore", "label1", "Restore Location:");
                btnChange.Text = GetIniFileString(langfile, "restore", "btnChange", "Change Location");
                lblDFilesSelected.Text = GetIniFileString(langfile, "restore", "lblDFilesSelected", "Files Selected for Restore:");
                lblDBytesSelected.Text = GetIniFileString(langfile, "restore", "lblDBytesSelected", "Bytes Selected for Restore:");
                btnList.Text = GetIniFileString(langfile, "restore", "btnList", "Clear Search");
                btnRestore.Text = GetIniFileString(langfile, "restore", "btnRestore", "Start Restore");
                tabFileProgress.Text = GetIniFileString(langfile, "restore", "tabFileProgress", "File Progress");
                tabRestoreProgress.Text = GetIniFileString(langfile, "restore", "tabRestoreProgress", "Restore Progress");
                tabErrorProgress.Text = GetIniFileString(langfile, "restore", "tabErrorProgress", "Errors");
                lblRedirect.Text = GetIniFileString(langfile, "restore", "lblRedirect", "Restore to: Original Location");
                txtRedirectLocation.Text = GetIniFileString(langfile, "restore", "txtRedirectLocation", "Original Location");
                toolTip1.SetToolTip(this.btnRestore, GetIniFileString(langfile, "restore", "tooltiprestore", "Click to start restoring files."));
                lblBackupLocation.Text = GetIniFileString(langfile, "restore", "BackupLocation", "Backup Location :");
                chkRestorePermissionFile.Text = GetIniFileString(langfile, "restore", "chkRestorePermissionFile", "Restore NTFS Permissions");
                chkShowPermission.Text = GetIniFileString(langfile, "restore", "chkShowPermission", "Show Permission File(s)");
                lblHaveDiskLocation.Text = GetIniFileString(langfile, "restore", "Havedisk", "Have a disk Location:");
                return true;
            }
            catch (Exception)
            {
                // Controls set before the failure keep their new text.
                return false;
            }
        }

        private void GetClientTempPath()
        {
            Manager.WriteLog("CALLING GetClientTempPath()...");
            // InitiateConnection is called before _ConnString is used by either branch.
            InitiateConnection();
            string sQuery = "";
            DataTable DT_PT = new DataTable();
            try
            {
                sQuery = "SELECT * FROM [Preferences]";

                Manager.WriteLog("QUERY - " + sQuery);

                // The two DBType checks are independent. A DBType that is neither ACCESS nor MSSQL
                // reads nothing and leaves sClientTempPath unchanged.
                if (Manager.DBType == (int)Manager.dbType.ACCESS)
                {
                    try
                    {
                        using (OleDbConnection olConn_db = new OleDbConnection(_ConnString))
                        {
                            OleDbCommand objCmd_DA = new OleDbCommand(sQuery, olConn_db);
                            olConn_db.Open();


                            OleDbDataAdapter objAdpt_DA = new OleDbDataAdapter();
                            objAdpt_DA.SelectCommand = objCmd_DA;
                            objAdpt_DA.Fill(DT_PT);

                            olConn_db.Close();
                            objAdpt_DA = null;
                            objCmd_DA = null;
                        }

                        // Only the first Preferences row is used. With no rows, sClientTempPath
                        // keeps its previous value.
                        if (DT_PT != null && DT_PT.Rows.Count > 0)
                        {
                            sClientTempPath = Convert.ToString(DT_PT.Rows[0]["TempPath"]);
                        }
                    }
                    catch (Exception Ex)
                    {
                        // A failed read is logged and not rethrown, so the caller cannot tell it
                        // from an empty table.
                        Manager.WriteLog("Error in GetClientTempPath() - " + Ex.Message);
                    }
                }
                if (Manager.DBType == (int)Manager.dbType.MSSQL)
                {
                    try
                    {
                        using (SqlConnection sqlConn_db = new SqlConnection(_ConnString))
                        {
                            SqlCommand objCmd_DA = new SqlCommand(sQuery, sqlConn_db);
                            sqlConn_db.Open();

                            SqlDataAdapter objAdpt_DA = new SqlDataAdapter();
                            objAdpt_DA.SelectCommand = objCmd_DA;
                            objAdpt_DA.Fill(DT_PT);

                            sqlConn_db.Close();
                            objAdpt_DA = null;
                            objCmd_DA = null;
                        }

                        if (DT_PT != null && DT_PT.Rows.Count > 0)
                        {
                            sClientTempPath = Convert.ToString(DT_PT.Rows[0]["TempPath"]);
                        }
                    }
                    catch (Exception Ex)
                    {
                        Manager.WriteLog("Error in GetClientTempPath() - " + Ex.Message);
                    }
                }
            }
            catch (Exception Ex)
            {
                Manager.WriteLog("Error in GetClientTempPath() - " + Ex.Message);
            }
        }

        public string GetRegKeyValue(string Path, string Key, string sDefault)
        {
            string sValue = "";
            try
            {
                // A null default is normalized to "" so that ReadRegistry never returns null
                // through it.
                if (sDefault == "" || sDefault == null)
                {
                    sDefault = "";
                }
                sValue = ReadRegistry(Registry.LocalMachine, @"SOFTWARE\" + Path, Key, sDefault);
                // ReadRegistry returns sDefault when a value is missing. This means the
                // Wow6432Node fallback only runs when sDefault is empty. For example, a default of
                // "1" is returned from the first read, and the 32-bit view is never checked.
                if (sValue == "" || sValue == null)
                {
                    sValue = ReadRegistry(Registry.LocalMachine, @"SOFTWARE\Wow6432Node\" + Path, Key, sDefault);
                }
            }
            catch (Exception)
            {
                sValue = "";
            }
            return sValue;
        }

        public static string ReadRegistry(RegistryKey node, string nodepath, string keyname, string sDefault)
        {
            string sValue = "";
            try
            {
                // A missing subkey makes OpenSubKey return null, and the following GetValue call
                // then throws. The catch turns that into an empty value, so the default is used.
                // Non-string values are converted to text, so a DWORD of 5 becomes "5".
                RegistryKey thisKey = node.OpenSubKey(nodepath);
                sValue = Convert.ToString(thisKey.GetValue(keyname));
            }
            catch
            {
                sValue = "";
            }
            if (String.IsNullOrEmpty(sValue))
            {
                sValue = sDefault;
            }
            return sValue;
        }

        #endregion
    }
}
