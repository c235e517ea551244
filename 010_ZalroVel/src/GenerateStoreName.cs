/*
 * Builds the file names under which backed-up files are stored, plus a few path helpers. The
 * store-name methods assemble one kind of string: an optional prefix from the source file name, a
 * local timestamp to the minute, a dot, a CRC field derived from the source path, an optional
 * twelve-digit size, a seven-digit count, the character code of the drive, one-letter backup,
 * plugin and link codes, an extension fragment and a .rbx or .vhd suffix. They share the
 * sanitizing helpers ContainsUnicodeCharacter, ReplacedUnicodeFilename and HasUnicodeFile, as well
 * as BackupTypeDescription and CalculateCRC. GenBaseFileName and GenTargetFileName build date-free
 * .rbb and .rbp names with a common stem, so a patch can be matched to its base. GetNextExt steps
 * a three-digit hex counter. The only instance state read here is the prefix length set through
 * StoreNameChars; some builders use it, and others replace it with RKey.StoreNameChars or zero.
 */
using System;
using Microsoft.VisualBasic;
using System.Text;
using System.IO;
using rbsstamina;
using System.Runtime.InteropServices;

namespace ZalroVel
{
    public class GenerateStoreName
    {
        //Check BackupType and its Values
        private const int BACKUP_FULL = 3;
        private const int BACKUP_INCREMENTAL = 1;
        private const int BACKUP_DIFFERENTIAL = 2;
        private const int BACKUP_PATCH = 4;

        usdfunc rbStam = new usdfunc();

        /// <summary>
        /// Written only from the catch in GenBaseFileName, and nothing in this class assigns it, so
        /// it must be set before that path runs.
        /// </summary>
        protected LogWriter log;

        /// <summary>
        /// Maximum length of the original-name prefix; zero or less means no prefix. Read by
        /// StoreNameCreate_Old and both DummyStoreNameCreate overloads; StoreNameCreate and
        /// StoreNameCreate_BMR take the limit from elsewhere.
        /// </summary>
        private int intStoreNameChars;

        /// <summary>
        /// Bound by name from Stamin32.DLL only when first called, so a missing DLL shows up at
        /// that call as DllNotFoundException rather than when the class loads.
        /// </summary>
        [DllImport("Stamin32.DLL", EntryPoint = "DxinstrBkwd")]
        public static extern long DxinstrBkwd(long PosistionFromEnd, string StringToSearch, string PatternToFind);

        public string sSubfldr;

        /// <summary>
        /// Older layout with no file size field. Layout: [prefix_]yyyyMMddHHmm.CRC + count(7) +
        /// drive code + type + source + link + last 3 ext chars + ".rbx".
        /// </summary>
        public string StoreNameCreate_Old(string strOrigName, string sExt, long lCount, int BackupType, int ResultCode,
            string PluginType, int LinkType)
        {
            string sFname;
            string sBkupType;
            string tSname;
            string sLinkType;
            string sSubpath = "";
            string sMainCRC;
            string sHdr;
            string rVal;
            int iStoreNameChars;

            iStoreNameChars = intStoreNameChars;
            sMainCRC = CalculateCRC(strOrigName);
            // CalculateCRC returns "" when its native calls throw; both that and "0" become eight
            // zeros so the CRC field is never empty.
            if (sMainCRC == "0")
            {
                sMainCRC = "00000000";
            }
            else
            {
                if (sMainCRC == "")
                {
                    sMainCRC = "00000000";
                }
            }

            // The prefix is the last path component. Both branches cut it to the limit and turn
            // spaces into underscores; the second branch first turns characters above 255 and
            // reserved filename characters into underscores. Example: limit 6 and "my file.txt"
            // gives "my fil", then "my_fil".
            if (iStoreNameChars > 0)
            {
                sFname = FileNameOnly(strOrigName);
                if (ContainsUnicodeCharacter(sFname) == false)
                {
                    if (Strings.Len(sFname) > iStoreNameChars)
                    {
                        sFname = Strings.Left(sFname, iStoreNameChars);
                    }

                    sFname = Strings.Replace(sFname, " ", "_", 1, -1, CompareMethod.Text);
                }
                else
                {
                    sFname = ReplacedUnicodeFilename(sFname);
                    if (Strings.Len(sFname) > iStoreNameChars)
                    {
                        sFname = Strings.Left(sFname, iStoreNameChars);
                    }
                    sFname = Strings.Replace(sFname, " ", "_", 1, -1, CompareMethod.Text);
                }
            }
            else
            {
                sFname = "";
            }

            DateTime dtNow = DateTime.Now;
            // "HH" is the two-digit hour on a 24-hour clock, so the twelve characters are date
            // plus hour and minute.
            tSname = Strings.Format(dtNow, "yyyyMMdd") + Strings.Format(dtNow, "HHmm");
            // ToString("0000000") pads to at least seven digits, so 12 becomes "0000012". Counts
            // above 9999999 widen the field and shift every later field.
            sSubpath = lCount.ToString("0000000");
            int iPath;
            // The drive field is the character code of the text before the first colon: "c:\data"
            // gives "C", then 67. A path without a colon makes IndexOf return -1, and Substring
            // then throws.
            iPath = strOrigName.IndexOf(":");
            string sDrive = strOrigName.Substring(0, iPath).ToUpper();
            string sDrive1 = Strings.Asc(sDrive).ToString();

            sBkupType = BackupTypeDescription(BackupType);
            sHdr = "";
            if (sBkupType == "BitBackup")
            {
                if (ResultCode == 0)
                {
                    sHdr = "F";
                }
                if (ResultCode == 1)
                {
                    sHdr = "B";
                }
                if (ResultCode == 2)
                {
                    sHdr = "P";
                }
            }
            else
            {
                sHdr = Strings.Left(sBkupType, 1);
            }
            string sPltypeCode;

            // Any unlisted plugin name, including an empty one, gets "N". "Exchange Server(VSS)"
            // and "Exchange Server-Database Level" share "C".
            switch (PluginType)
            {
                case "System State":
                    sPltypeCode = "S";
                    break;
                case "Active Directory":
                    sPltypeCode = "A";
                    break;
                case "SQL Server":
                    sPltypeCode = "Q";
                    break;
                case "Exchange Server":
                    sPltypeCode = "X";
                    break;
                case "SharePoint":
                    sPltypeCode = "P";
                    break;
                case "Exchange Server(VSS)":
                    sPltypeCode = "C";
                    break;
                case "Exchange Server-Database Level":
                    sPltypeCode = "C";
                    break;
                case "Active Directory(VSS)":
                    sPltypeCode = "D";
                    break;
                case "Outlook":
                    sPltypeCode = "O";
                    break;
                default:
                    sPltypeCode = "N";
                    break;
            }
            // Link codes 0, 1 and 2 give N, F and D. Any other value leaves the field empty, which
            // makes the name one character shorter.
            sLinkType = "";
            if (LinkType == 0)
            {
                sLinkType = "N";
            }
            if (LinkType == 1)
            {
                sLinkType = "F";
            }
            if (LinkType == 2)
            {
                sLinkType = "D";
            }
            if (sFname != "")
            {
                sFname += "_";
            }
            // Example tail after the CRC, for count 12 on drive C, a Full backup, an unlisted
            // plugin, link 0 and extension "docx": "0000012" + "67" + "F" + "N" + "N" + "ocx" +
            // ".rbx".
            rVal = sFname + tSname + "." + sMainCRC + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".rbx";

            return rVal;
        }

        /// <summary>
        /// Layout: [prefix_]yyyyMMddHHmm.CRC + 12-digit file size + 7-digit count + drive code +
        /// header + plugin code + link code + last three extension characters, then .vhd for plugin
        /// "BMR" and .rbx otherwise. The source file must exist, because its length is read from
        /// disk.
        /// </summary>
        public string StoreNameCreate(string strOrigName, string sExt, long lFileCount, int BackupType, int BitBkup_Type, string PluginType)
        {
            string sFname;
            string sBkupType;
            string tSname;
            string sLinkType;
            string sSubpath = "";
            string sMainCRC;
            string sHdr;
            string sFilesize;
            string rVal;
            int iStoreNameChars;
            int LinkType = 0;

            iStoreNameChars = intStoreNameChars;
            // The limit comes from RKey.StoreNameChars, replacing the instance value set through
            // StoreNameChars.
            iStoreNameChars = RKey.StoreNameChars;

            sMainCRC = CalculateCRC(strOrigName);
            if (sMainCRC == "0")
            {
                sMainCRC = "00000000";
            }
            else
            {
                if (sMainCRC == "")
                {
                    sMainCRC = "00000000";
                }
            }

            if (iStoreNameChars > 0)
            {
                sFname = FileNameOnly(strOrigName);
                if (ContainsUnicodeCharacter(sFname) == false)
                {
                    if (Strings.Len(sFname) > iStoreNameChars)
                    {
                        sFname = Strings.Left(sFname, iStoreNameChars);
                    }

                    sFname = Strings.Replace(sFname, " ", "_", 1, -1, CompareMethod.Text);
                }
                else
                {
                    sFname = ReplacedUnicodeFilename(sFname);
                    if (Strings.Len(sFname) > iStoreNameChars)
                    {
                        sFname = Strings.Left(sFname, iStoreNameChars);
                    }
                    sFname = Strings.Replace(sFname, " ", "_", 1, -1, CompareMethod.Text);
                }
                // HasUnicodeFile checks the whole path, not just the name. Any character outside
                // ASCII anywhere in the path drops the prefix entirely, including accented Latin
                // letters that the earlier test lets through.
                if (HasUnicodeFile(strOrigName))
                {
                    sFname = "";
                }
            }
            else
            {
                sFname = "";
            }

            // The timestamp uses local time to the minute, so names built for one file within the
            // same minute differ only through the other fields.
            DateTime dtNow = DateTime.Now;
            tSname = Strings.Format(dtNow, "yyyyMMdd") + Strings.Format(dtNow, "HHmm");
            sSubpath = lFileCount.ToString("0000000");

            long lFilesize;
            FileInfo finfo = new FileInfo(strOrigName);
            // FileInfo.Length throws FileNotFoundException for a missing file or a directory, and
            // nothing in this method catches it.
            lFilesize = finfo.Length;

            string strFileExt = finfo.Extension;

            // A negative size is moved up by 2^32 (2147483647 + 2147483647 + 2 = 4294967296),
            // reading it as an unsigned 32-bit value: -1 goes to 2147483646, then 4294967293, then
            // 4294967295.
            if (lFilesize < 0)
            {
                lFilesize = (2147483647 + lFilesize);
                lFilesize = lFilesize + 2147483647;
                lFilesize = lFilesize + 2;
            }

            // Twelve digits hold sizes up to 999999999999 bytes; a larger size adds digits and
            // shifts the later fields.
            sFilesize = lFilesize.ToString("000000000000");

            int iPath;
            iPath = strOrigName.IndexOf(":");
            // A path with no drive (a share, or a path outside Windows) gives the code of its first character.
            string sDrive = strOrigName.Substring(0, Math.Max(iPath, 1)).ToUpper();
            // Strings.Asc uses only the first character, so "C" and "CD" both give 67, and a share
            // path starting with a backslash gives 92.
            string sDrive1 = Strings.Asc(sDrive).ToString();

            // Same header rule as StoreNameCreate_Old, but the BitBackup letter comes from
            // BitBkup_Type.
            sBkupType = BackupTypeDescription(BackupType);
            sHdr = "";
            if (sBkupType == "BitBackup")
            {
                if (BitBkup_Type == 0)
                {
                    sHdr = "F";
                }
                if (BitBkup_Type == 1)
                {
                    sHdr = "B";
                }
                if (BitBkup_Type == 2)
                {
                    sHdr = "P";
                }
            }
            else
            {
                sHdr = Strings.Left(sBkupType, 1);
            }
            string sPltypeCode;
            switch (PluginType)
            {
                case "System State":
                    sPltypeCode = "S";
                    break;
                case "Active Directory":
                    sPltypeCode = "A";
                    break;
                case "SQL Server":
                    sPltypeCode = "Q";
                    break;
                case "Exchange Server":
                    sPltypeCode = "X";
                    break;
                case "SharePoint":
                    sPltypeCode = "P";
                    break;
                case "Exchange Server(VSS)":
                    sPltypeCode = "C";
                    break;
                case "Exchange Server-Database Level":
                    sPltypeCode = "C";
                    break;
                case "Active Directory(VSS)":
                    sPltypeCode = "D";
                    break;
                case "Outlook":
                    sPltypeCode = "O";
                    break;
                default:
                    sPltypeCode = "N";
                    break;
            }

            // LinkType is set to 0 at the top of this method, so this field is always "N" here.
            sLinkType = "";
            if (LinkType == 0)
            {
                sLinkType = "N";
            }
            if (LinkType == 1)
            {
                sLinkType = "F";
            }
            if (LinkType == 2)
            {
                sLinkType = "D";
            }
            if (sFname != "")
            {
                sFname += "_";
            }

            // The outer test reads the encryption setting from a new Schedule when RKey.SVERSION
            // is empty and from RKey.EncryptionMethod otherwise, but every branch builds the same
            // string. Only PluginType "BMR" changes the suffix to .vhd. "BMR" is not in the plugin
            // switch, so its plugin code is "N".
            if (RKey.SVERSION == "")
            {
                Schedule cSc = new Schedule();
                if (cSc.EncryptMethod == 1)
                {
                    if (PluginType == "BMR")
                    {
                        rVal = sFname + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".vhd";
                    }
                    else
                    {
                        rVal = sFname + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".rbx";
                    }
                }
                else
                {
                    if (PluginType == "BMR")
                    {
                        rVal = sFname + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".vhd";
                    }
                    else
                    {
                        rVal = sFname + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".rbx";
                    }
                }
            }
            else
            {
                if (RKey.EncryptionMethod == 1)
                {
                    if (PluginType == "BMR")
                    {
                        rVal = sFname + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".vhd";
                    }
                    else
                    {
                        rVal = sFname + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".rbx";
                    }
                }
                else
                {
                    if (PluginType == "BMR")
                    {
                        rVal = sFname + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".vhd";
                    }
                    else
                    {
                        rVal = sFname + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".rbx";
                    }
                }
            }

            return rVal;
        }

        /// <summary>
        /// Same layout as StoreNameCreate, but the size comes from lngFilesize instead of from
        /// disk, so the source path need not exist. The prefix is always empty, because the limit
        /// is forced to 0 below.
        /// </summary>
        public string StoreNameCreate_BMR(string strOrigName, string sExt, long lFileCount, int BackupType, int BitBkup_Type, string PluginType, long lngFilesize)
        {
            string sFname;
            string sBkupType;
            string tSname;
            string sLinkType;
            string sSubpath = "";
            string sMainCRC;
            string sHdr;
            string sFilesize;
            string rVal;
            int iStoreNameChars;
            int LinkType = 0;
            iStoreNameChars = intStoreNameChars;
            iStoreNameChars = RKey.StoreNameChars;
            // The last assignment wins: the limit is 0, so the prefix block never runs and the
            // name starts with the timestamp.
            iStoreNameChars = 0;
            sMainCRC = CalculateCRC(strOrigName);
            if (sMainCRC == "0")
            {
                sMainCRC = "00000000";
            }
            else
            {
                if (sMainCRC == "")
                {
                    sMainCRC = "00000000";
                }
            }

            if (iStoreNameChars > 0)
            {
                sFname = FileNameOnly(strOrigName);
                if (ContainsUnicodeCharacter(sFname) == false)
                {
                    if (Strings.Len(sFname) > iStoreNameChars)
                    {
                        sFname = Strings.Left(sFname, iStoreNameChars);
                    }

                    sFname = Strings.Replace(sFname, " ", "_", 1, -1, CompareMethod.Text);
                }
                else
                {
                    sFname = ReplacedUnicodeFilename(sFname);
                    if (Strings.Len(sFname) > iStoreNameChars)
                    {
                        sFname = Strings.Left(sFname, iStoreNameChars);
                    }
                    sFname = Strings.Replace(sFname, " ", "_", 1, -1, CompareMethod.Text);
                }
                if (HasUnicodeFile(strOrigName))
                {
                    sFname = "";
                }
            }
            else
            {
                sFname = "";
            }

            DateTime dtNow = DateTime.Now;
            tSname = Strings.Format(dtNow, "yyyyMMdd") + Strings.Format(dtNow, "HHmm");
            sSubpath = lFileCount.ToString("0000000");

            long lFilesize;
            lFilesize = lngFilesize;

            if (lFilesize < 0)
            {
                lFilesize = (2147483647 + lFilesize);
                lFilesize = lFilesize + 2147483647;
                lFilesize = lFilesize + 2;
            }

            // Strings.Format with a zero mask pads as ToString does in StoreNameCreate: 1024
            // becomes "000000001024".
            sFilesize = Strings.Format(lFilesize, "000000000000");

            int iPath;
            iPath = strOrigName.IndexOf(":");
            // Unlike StoreNameCreate, this has no fallback, so the path must have at least one
            // character before its first colon; otherwise Substring or Strings.Asc throws.
            string sDrive = strOrigName.Substring(0, iPath).ToUpper();
            string sDrive1 = Strings.Asc(sDrive).ToString();

            sBkupType = BackupTypeDescription(BackupType);
            sHdr = "";
            if (sBkupType == "BitBackup")
            {
                if (BitBkup_Type == 0)
                {
                    sHdr = "F";
                }
                if (BitBkup_Type == 1)
                {
                    sHdr = "B";
                }
                if (BitBkup_Type == 2)
                {
                    sHdr = "P";
                }
            }
            else
            {
                sHdr = Strings.Left(sBkupType, 1);
            }
            string sPltypeCode;
            switch (PluginType)
            {
                case "System State":
                    sPltypeCode = "S";
                    break;
                case "Active Directory":
                    sPltypeCode = "A";
                    break;
                case "SQL Server":
                    sPltypeCode = "Q";
                    break;
                case "Exchange Server":
                    sPltypeCode = "X";
                    break;
                case "SharePoint":
                    sPltypeCode = "P";
                    break;
                case "Exchange Server(VSS)":
                    sPltypeCode = "C";
                    break;
                case "Exchange Server-Database Level":
                    sPltypeCode = "C";
                    break;
                case "Active Directory(VSS)":
                    sPltypeCode = "D";
                    break;
                case "Outlook":
                    sPltypeCode = "O";
                    break;
                default:
                    sPltypeCode = "N";
                    break;
            }

            sLinkType = "";
            if (LinkType == 0)
            {
                sLinkType = "N";
            }
            if (LinkType == 1)
            {
                sLinkType = "F";
            }
            if (LinkType == 2)
            {
                sLinkType = "D";
            }
            if (sFname != "")
            {
                sFname += "_";
            }

            // Every branch gives the same name; only "BMR" selects .vhd.
            if (RKey.SVERSION == "")
            {
                Schedule cSc = new Schedule();
                if (cSc.EncryptMethod == 1)
                {
                    if (PluginType == "BMR")
                    {
                        rVal = sFname + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".vhd";
                    }
                    else
                    {
                        rVal = sFname + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".rbx";
                    }
                }
                else
                {
                    if (PluginType == "BMR")
                    {
                        rVal = sFname + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".vhd";
                    }
                    else
                    {
                        rVal = sFname + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".rbx";
                    }
                }
            }
            else
            {
                if (RKey.EncryptionMethod == 1)
                {
                    if (PluginType == "BMR")
                    {
                        rVal = sFname + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".vhd";
                    }
                    else
                    {
                        rVal = sFname + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".rbx";
                    }
                }
                else
                {
                    if (PluginType == "BMR")
                    {
                        rVal = sFname + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".vhd";
                    }
                    else
                    {
                        rVal = sFname + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + Strings.Right(sExt, 3) + ".rbx";
                    }
                }
            }

            return rVal;
        }

        /// <summary>
        /// Passes the path string to usdfunc.DxCRC16CStr and renders the result with
        /// usdfunc.DxHexStr. Any exception gives "", which the store-name methods turn into eight
        /// zeros, while GenBaseFileName and GenTargetFileName replace only "0".
        /// </summary>
        public static string CalculateCRC(string strFilename)
        {
            string rVal = "";
            try
            {
                int iVal = usdfunc.DxCRC16CStr(strFilename);
                rVal = usdfunc.DxHexStr(iVal);
            }
            catch (Exception)
            {
            }
            return rVal;
        }

        /// <summary>
        /// Only StoreNameCreate_Old and the DummyStoreNameCreate overloads read the value set here.
        /// </summary>
        public int StoreNameChars
        {
            get
            {
                return intStoreNameChars;
            }
            set
            {
                intStoreNameChars = value;
            }
        }

        /// <summary>
        /// Returns the last path component as FileInfo.Name gives it, whether or not the file
        /// exists. A path FileInfo rejects, such as an empty one, gives "".
        /// </summary>
        private string FileNameOnly(string fname)
        {
            try
            {
                FileInfo Finfo = new FileInfo(fname);
                return Finfo.Name;
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Maps the backup-type constants to words whose first letter becomes the header in a store
        /// name. Any other code gives "", which leaves the header empty.
        /// </summary>
        public string BackupTypeDescription(int intType)
        {
            if (intType == BACKUP_FULL)
            {
                return "Full";
            }
            if (intType == BACKUP_INCREMENTAL)
            {
                return "Incremental";
            }
            if (intType == BACKUP_PATCH) //BitBackup
            {
                return "BitBackup";
            }
            if (intType == BACKUP_DIFFERENTIAL)
            {
                return "Differential";
            }
            return "";
        }

        /// <summary>
        /// Returns true at the first character above 255 or any of the nine characters Windows
        /// forbids in file names. An empty string gives false, and null throws from ToCharArray.
        /// </summary>
        public bool ContainsUnicodeCharacter(string input)
        {
            var charArray = input.ToCharArray();
            foreach (var c in charArray)
            {
                if (c > 255)
                {
                    return true;
                }
                else if (c == '\\' || c == '/' || c == ':' || c == '*' || c == '?' || c == '\"' || c =='<' || c == '>' || c == '|')
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Encodes the text as UTF-8 and decodes it as ASCII, which turns every byte above 127 into
        /// "?". Any non-ASCII character is caught this way, for example "é" becomes "??", but a "?"
        /// already in the input also gives true.
        /// </summary>
        public bool HasUnicodeFile(string input)
        {
            try
            {
                string stringUTF8 = Encoding.ASCII.GetString(Encoding.UTF8.GetBytes(input));
                if (stringUTF8.Contains("?"))
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Keeps the length and position of every character, putting "_" wherever
        /// ContainsUnicodeCharacter would return true: "a:b?.txt" becomes "a_b_.txt". A character
        /// outside the basic plane is two UTF-16 units above 255, so it gives two underscores. Null
        /// input reaches the catch and gives "".
        /// </summary>
        public string ReplacedUnicodeFilename(string input)
        {
            int iMaxChar;
            int i;
            char[] charArray;
            string sChar;
            char fChar;
            char[] strArray;
            try
            {
                iMaxChar = Strings.Len(input);
                i = 0;
                charArray = new char[iMaxChar];
                sChar = "_";
                fChar = Convert.ToChar(sChar);
                strArray = input.ToCharArray();
                foreach (var c in strArray)
                {
                    if (c > 255)
                    {
                        charArray[i] = fChar;
                        i++;
                    }
                    else if (c == '\\' || c == '/' || c == ':' || c == '*' || c == '?' || c == '\"' || c == '<' || c == '>' || c == '|')
                    {
                        charArray[i] = fChar;
                        i++;
                    }
                    else
                    {
                        charArray[i] = c;
                        i++;
                    }
                }
                return new string(charArray);
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Builds a name in the StoreNameCreate layout, but with the CRC and size fields all zeros,
        /// the link code fixed at "N" whatever LinkType is, all of sExt rather than its last three
        /// characters, and always .rbx. It uses the instance limit, skips the HasUnicodeFile check,
        /// and needs a character before a colon in the path.
        /// </summary>
        public string DummyStoreNameCreate(string strOrigName, string sExt, long lCount, int BackupType, int ResultCode,
           string PluginType, int LinkType)
        {
            string sPrefix;
            string sBkupType;
            string tSname;
            string sLinkType;
            string sSubpath = "";
            string sMainCRC;
            string sHdr;
            string sFilesize;
            string rVal;
            int iStoreNameChars;

            iStoreNameChars = intStoreNameChars;
            sMainCRC = "00000000";
            if (iStoreNameChars > 0)
            {
                sPrefix = FileNameOnly(strOrigName);
                if (ContainsUnicodeCharacter(sPrefix) == false)
                {
                    if (Strings.Len(sPrefix) > iStoreNameChars)
                    {
                        sPrefix = Strings.Left(sPrefix, iStoreNameChars);
                    }

                    sPrefix = Strings.Replace(sPrefix, " ", "_", 1, -1, CompareMethod.Text);
                }
                else
                {
                    sPrefix = ReplacedUnicodeFilename(sPrefix);
                    if (Strings.Len(sPrefix) > iStoreNameChars)
                    {
                        sPrefix = Strings.Left(sPrefix, iStoreNameChars);
                    }
                    sPrefix = Strings.Replace(sPrefix, " ", "_", 1, -1, CompareMethod.Text);
                }
            }
            else
            {
                sPrefix = "";
            }

            DateTime dtNow = DateTime.Now;
            tSname = Strings.Format(dtNow, "yyyyMMdd") + Strings.Format(dtNow, "HHmm");
            sSubpath = lCount.ToString("0000000");
            // Twelve zeros match the twelve-digit width of the size field in StoreNameCreate.
            sFilesize = "000000000000";
            int iPath;
            iPath = strOrigName.IndexOf(":");
            string sDrive = strOrigName.Substring(0, iPath).ToUpper();
            string sDrive1 = Strings.Asc(sDrive).ToString();

            sBkupType = BackupTypeDescription(BackupType);
            sHdr = "";
            if (sBkupType == "BitBackup")
            {
                if (ResultCode == 0)
                {
                    sHdr = "F";
                }
                if (ResultCode == 1)
                {
                    sHdr = "B";
                }
                if (ResultCode == 2)
                {
                    sHdr = "P";
                }
            }
            else
            {
                sHdr = Strings.Left(sBkupType, 1);
            }
            string sPltypeCode;

            switch (PluginType)
            {
                case "System State":
                    sPltypeCode = "S";
                    break;
                case "Active Directory":
                    sPltypeCode = "A";
                    break;
                case "SQL Server":
                    sPltypeCode = "Q";
                    break;
                case "Exchange Server":
                    sPltypeCode = "X";
                    break;
                case "SharePoint":
                    sPltypeCode = "P";
                    break;
                case "Exchange Server(VSS)":
                    sPltypeCode = "C";
                    break;
                case "Exchange Server-Database Level":
                    sPltypeCode = "C";
                    break;
                case "Active Directory(VSS)":
                    sPltypeCode = "D";
                    break;
                case "Outlook":
                    sPltypeCode = "O";
                    break;
                default:
                    sPltypeCode = "N";
                    break;
            }
            sLinkType = "N";
            if (sPrefix != "")
            {

                sPrefix += "_";
            }
            // sExt goes in whole, so a four-character extension makes this name one character
            // longer than a StoreNameCreate name with the same parts.
            rVal = sPrefix + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + sExt + ".rbx";

            return rVal;
        }

        /// <summary>
        /// Builds a date-free base-file name: CRC + 7-digit count + name without its last extension
        /// + that extension without its dot + .rbb, so "report.docx" ends in "reportdocx.rbb". With
        /// OnlyName false, strExt and a backslash go in front as a folder.
        /// </summary>
        public string GenBaseFileName(string strFileName, string strExt, long lCount, bool OnlyName)
        {
            try
            {
                string strCRC = CalculateCRC(strFileName);
                string strSub;

                // When the CRC is "0", the directory path with colons and backslashes removed is
                // used in its place: "C:\data\sub\x.txt" gives "Cdatasub". An empty CRC from a
                // failed call is kept as is.
                if (strCRC == "0")
                {
                    strSub = Strings.Replace(GetFilePath(strFileName), ":", "", 1, -1, CompareMethod.Text);
                    strCRC = Strings.Replace(strSub, "\\", "", 1, -1, CompareMethod.Text);
                }

                string strSubCount = lCount.ToString("0000000");

                string strFinalRes;
                if (OnlyName)
                {
                    strFinalRes = strCRC + strSubCount + OnlyFileName(FileNameOnly(strFileName)) + FileExtensionOnly(strFileName) + ".rbb";
                }
                else
                {
                    strFinalRes = strExt + "\\" + strCRC + strSubCount + OnlyFileName(FileNameOnly(strFileName)) + FileExtensionOnly(strFileName) + ".rbb";
                }

                return strFinalRes;
            }
            catch (Exception ex)
            {
                // If log is null, WriteLog throws inside the catch and the exception leaves the
                // method instead of returning "".
                log.WriteLog("(GenBaseFileName)" + ex.Message, 0, 3, "");
                return "";
            }
        }

        /// <summary>
        /// Builds the patch name from the same stem as GenBaseFileName with OnlyName false,
        /// followed by "patch", the decimal PatchCount and .rbp. For count 16, "rbackup_G3Y.exe"
        /// and patch 0, the name ends in "0000016rbackup_G3Yexepatch0.rbp". Unlike GenBaseFileName,
        /// this method catches no errors.
        /// </summary>
        public string GenTargetFileName(string strFileName, long PatchCount, string strExt, long lCount)
        {
            //Needs to match name/extension to BaseFileName.
            //Does not include date/time on the .rbp files since we want to find them after the fact.            
            //146B7646016G1200rbackup_G3Y.exe.rbb
            //146B7646016G1200rbackup_G3Y.exePatch0.rbp

            string strCRC = CalculateCRC(strFileName);
            string strSub;

            // Same fallback as GenBaseFileName; the two must stay identical or patch names stop
            // matching their base files.
            if (strCRC == "0")
            {
                strSub = Strings.Replace(GetFilePath(strFileName), ":", "", 1, -1, CompareMethod.Text);
                strCRC = Strings.Replace(strSub, "\\", "", 1, -1, CompareMethod.Text);
            }

            string strSubCount = lCount.ToString("0000000");

            return strExt + "\\" + strCRC + strSubCount + OnlyFileName(FileNameOnly(strFileName)) + FileExtensionOnly(strFileName) + "patch" + PatchCount.ToString() + ".rbp";
        }

        /// <summary>
        /// Same layout and fixed zero CRC and size fields as the seven-argument overload.
        /// </summary>
        public string DummyStoreNameCreate(string strOrigName, string sExt, long lCount, int BackupType, int ResultCode,
           string PluginType, int LinkType, long lngSize)
        {
            string sPrefix;
            string sBkupType;
            string tSname;
            string sLinkType;
            string sSubpath = "";
            string sMainCRC;
            string sHdr;
            string sFilesize;
            string rVal;
            int iStoreNameChars;

            iStoreNameChars = intStoreNameChars;
            sMainCRC = "00000000";
            if (iStoreNameChars > 0)
            {
                sPrefix = FileNameOnly(strOrigName);
                if (ContainsUnicodeCharacter(sPrefix) == false)
                {
                    if (Strings.Len(sPrefix) > iStoreNameChars)
                    {
                        sPrefix = Strings.Left(sPrefix, iStoreNameChars);
                    }

                    sPrefix = Strings.Replace(sPrefix, " ", "_", 1, -1, CompareMethod.Text);
                }
                else
                {
                    sPrefix = ReplacedUnicodeFilename(sPrefix);
                    if (Strings.Len(sPrefix) > iStoreNameChars)
                    {
                        sPrefix = Strings.Left(sPrefix, iStoreNameChars);
                    }
                    sPrefix = Strings.Replace(sPrefix, " ", "_", 1, -1, CompareMethod.Text);
                }
            }
            else
            {
                sPrefix = "";
            }

            DateTime dtNow = DateTime.Now;
            tSname = Strings.Format(dtNow, "yyyyMMdd") + Strings.Format(dtNow, "HHmm");
            sSubpath = lCount.ToString("0000000");
            sFilesize = "000000000000";
            int iPath;
            iPath = strOrigName.IndexOf(":");
            string sDrive = strOrigName.Substring(0, iPath).ToUpper();
            string sDrive1 = Strings.Asc(sDrive).ToString();

            sBkupType = BackupTypeDescription(BackupType);
            sHdr = "";
            if (sBkupType == "BitBackup")
            {
                if (ResultCode == 0)
                {
                    sHdr = "F";
                }
                if (ResultCode == 1)
                {
                    sHdr = "B";
                }
                if (ResultCode == 2)
                {
                    sHdr = "P";
                }
            }
            else
            {
                sHdr = Strings.Left(sBkupType, 1);
            }
            string sPltypeCode;

            switch (PluginType)
            {
                case "System State":
                    sPltypeCode = "S";
                    break;
                case "Active Directory":
                    sPltypeCode = "A";
                    break;
                case "SQL Server":
                    sPltypeCode = "Q";
                    break;
                case "Exchange Server":
                    sPltypeCode = "X";
                    break;
                case "SharePoint":
                    sPltypeCode = "P";
                    break;
                case "Exchange Server(VSS)":
                    sPltypeCode = "C";
                    break;
                case "Exchange Server-Database Level":
                    sPltypeCode = "C";
                    break;
                case "Active Directory(VSS)":
                    sPltypeCode = "D";
                    break;
                case "Outlook":
                    sPltypeCode = "O";
                    break;
                default:
                    sPltypeCode = "N";
                    break;
            }
            sLinkType = "N";
            if (sPrefix != "")
            {

                sPrefix += "_";
            }
            rVal = sPrefix + tSname + "." + sMainCRC + sFilesize + sSubpath + sDrive1 + sHdr + sPltypeCode + sLinkType + sExt + ".rbx";
            
            return rVal;
        }

        /// <summary>
        /// Applies the same test as ContainsUnicodeCharacter.
        /// </summary>
        public bool ContainsUnicodeCharacter_New(string input)
        {
            var charArray = input.ToCharArray();
            foreach (var c in charArray)
            {
                if (c > 255)
                {
                    return true;
                }
                else if (c == '\\' || c == '/' || c == ':' || c == '*' || c == '?' || c == '\"' || c == '<' || c == '>' || c == '|')
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Applies the same mapping as ReplacedUnicodeFilename.
        /// </summary>
        public string ReplacedUnicodeFilename_New(string input)
        {
            int iMaxChar;
            int i;
            char[] charArray;
            string sChar;
            char fChar;
            char[] strArray;
            try
            {
                iMaxChar = Strings.Len(input);
                i = 0;
                charArray = new char[iMaxChar];
                sChar = "_";
                fChar = Convert.ToChar(sChar);
                strArray = input.ToCharArray();
                foreach (var c in strArray)
                {
                    if (c > 255)
                    {
                        charArray[i] = fChar;
                        i++;
                    }
                    else if (c == '\\' || c == '/' || c == ':' || c == '*' || c == '?' || c == '\"' || c == '<' || c == '>' || c == '|')
                    {
                        charArray[i] = fChar;
                        i++;
                    }
                    else
                    {
                        charArray[i] = c;
                        i++;
                    }
                }
                return new string(charArray);
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Maps a folder label to a path. "Windows" and "Winnt" both read the windir variable, and
        /// an unknown label or any failure gives "".
        /// </summary>
        private string GetSpecialFolderPath(string sfilter)
        {
            try
            {
                string filter = sfilter;
                string rVal;
                switch (filter)
                {
                    case "Windows":
                        rVal = Environment.GetEnvironmentVariable("windir");
                        break;
                    case "Winnt":
                        rVal = Environment.GetEnvironmentVariable("windir");
                        break;
                    case "System":
                        rVal = Environment.GetFolderPath(Environment.SpecialFolder.System);
                        break;
                    case "Temporary":
                        rVal = Microsoft.VisualBasic.FileIO.SpecialDirectories.Temp;
                        break;
                    case "Temporary Internet Files":
                        rVal = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache);
                        break;
                    case "Cookies":
                        rVal = Environment.GetFolderPath(Environment.SpecialFolder.Cookies);
                        break;
                    case "History":
                        rVal = Environment.GetFolderPath(Environment.SpecialFolder.History);
                        break;
                    case "Application Data":
                        rVal = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                        break;
                    default:
                        rVal = "";
                        break;
                }
                return rVal;
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Same behaviour as FileNameOnly.
        /// </summary>
        private string FileNameOnly_New(string fname)
        {
            try
            {
                FileInfo Finfo = new FileInfo(fname);
                return Finfo.Name;
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Scans from the end with 1-based Mid and cuts before the last dot. The loop stops before
        /// position 1, so a leading dot is kept: "a.b.c" gives "a.b", while ".profile" and "readme"
        /// stay unchanged.
        /// </summary>
        private string OnlyFileName(string fname)
        {
            try
            {
                string rVal = fname;

                for (int iCount = Strings.Len(fname); iCount > 1; iCount--)
                {
                    if (Strings.Mid(fname, iCount, 1) == ".")
                    {
                        rVal = Strings.Left(fname, iCount - 1);
                        break;
                    }
                }

                return rVal;
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Returns the directory part with a trailing backslash. For a root path such as "C:\",
        /// DirectoryName is null, so AppendBS throws and the catch returns "".
        /// </summary>
        private string GetFilePath(string strIn)
        {
            try
            {
                FileInfo Finfo = new FileInfo(strIn);
                return AppendBS(Finfo.DirectoryName);
            }
            catch (Exception)
            {
                return "";
            }
        }

        public string AppendBS(string strA)
        {
            //'Appends a backslash to given string value if needed
            string rVal;
            // Null input throws here; GetFilePath absorbs that in its catch.
            if (strA.EndsWith(@"\"))
            {
                rVal = strA;
            }
            else
            {
                rVal = strA + "\\";
            }
            return rVal;
        }

        /// <summary>
        /// Returns the extension with its dot, as FileInfo.Extension gives it: "x.docx" gives
        /// ".docx".
        /// </summary>
        private string FileExtOnly(string fname)
        {
            try
            {
                FileInfo Finfo = new FileInfo(fname);
                return Finfo.Extension;
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Returns the extension without its dot: "x.docx" gives "docx". A name with no extension
        /// gives "", because Mid past the end is empty.
        /// </summary>
        private string FileExtensionOnly(string fname)
        {
            try
            {
                FileInfo Finfo = new FileInfo(fname);
                return Strings.Mid(Finfo.Extension, 2);
            }
            catch (Exception)
            {
                return "";
            }
        }

        /// <summary>
        /// Deletes the file if present, then its folder if the folder holds no files. GetFiles
        /// ignores subfolders, so a folder holding only subfolders passes the check and the
        /// non-recursive Delete throws. That, a missing folder and any other error are swallowed.
        /// </summary>
        public void DelFileAndFolder(string strFile)
        {
            try
            {
                string strFDir;

                FileInfo Finfo = new FileInfo(strFile);
                if (Finfo.Exists)
                {
                    Finfo.Delete();
                }

                strFDir = GetFilePath(strFile);

                DirectoryInfo Dinfo = new DirectoryInfo(strFDir);
                if (Dinfo.GetFiles().Length == 0)
                {
                    Dinfo.Delete();
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Returns the next uppercase hex counter after strHex, normally three digits; null or
        /// empty starts at "001". A non-empty DBConn.NP_Ext replaces whatever was computed.
        /// </summary>
        public string GetNextExt(string strHex)
        {
            string rVal = "";
            Int64 lVal;
            int iLen;
            string sPadding = "";

            if (String.IsNullOrEmpty(strHex))
            {
                rVal = "001";
            }
            else
            {
                // Convert.ToInt32 parses base 16 and throws on text that is not hex. This call is
                // outside any try, so the exception reaches the caller.
                lVal = Convert.ToInt32(strHex, 16) + 1;
                int i;
                string sHexValue = lVal.ToString("X");
                iLen = sHexValue.Length;

                // Below FFF the value has at most three hex digits, so two zeros plus the last
                // three characters pad it: "00A" gives 11, then "B", then "00B".
                if (lVal < 4095)
                {
                    sPadding = "00";
                    sHexValue = sPadding + sHexValue;
                    rVal = sHexValue.Substring(sHexValue.Length - 3);
                }
                else
                {
                    // From FFF up, the value is padded with one fewer zero than its length. At
                    // 4095, "FFF" becomes "00FFF" and Substring(2, 3) gives "FFF". At 4096, "1000"
                    // becomes "0001000"; Substring(4, 4) runs past the end and throws, so the
                    // catch returns the last four characters, "1000".
                    for (i = 1; i <= iLen - 1; i++)
                    {
                        sPadding = sPadding + "0";
                    }

                    sHexValue = sPadding + sHexValue;
                    try
                    {
                        rVal = sHexValue.Substring(sHexValue.Length - 3, iLen);
                    }
                    catch (Exception)
                    {
                        rVal = sHexValue.Substring(sHexValue.Length - iLen, iLen);
                    }
                }
            }

            try
            {
                // Reading DBConn.NP_Ext is guarded, so a failure there keeps the computed value.
                if (!string.IsNullOrEmpty(DBConn.NP_Ext))
                {
                    rVal = DBConn.NP_Ext;
                }
            }
            catch (Exception)
            {

            }

            return rVal;
        }
    }
}
