using System;
using RBSysLibNet82;

namespace Restore.UIControls
{
    /// <summary>
    /// The members of Manager that the catalogue-recovery form of CalbeZo (frmEncryptionKey) calls.
    /// </summary>
    public partial class Manager
    {
        /// <summary>The developer log switch (the DLog setting), under the name the recovery reads it by.</summary>
        public static string DevLog
        {
            get { return sDEVLOG; }
            set { sDEVLOG = value; }
        }

        /// <summary>True while a disaster recovery is to be logged step by step.</summary>
        public static bool bsDRLog = false;

        /// <summary>The command the restore tool was started with ("DR" for a disaster recovery).</summary>
        public static string sCommArg = "";

        /// <summary>
        /// Unzips a catalogue with the key by the old method (the keys that the zip library of the form cannot
        /// take). Gives the stored file name, the archive comment and, on failure, the error.
        /// </summary>
        public static bool DecompressFile(string strSource, string strDestFolder, string strKey, ref string strFileName, ref string strComment, ref string strErr)
        {
            return new cCryptoSys().Unzip(strSource, strDestFolder, strKey, ref strFileName, ref strComment, ref strErr);
        }

        /// <summary>A key given in hex (as a key file holds it) as its text.</summary>
        public static string ConvertKeytoText(string strKey)
        {
            return new cCryptoSys().HexToString(strKey);
        }

        /// <summary>
        /// Fills a typed key up to the length of the encryption method (the index of the client's method list:
        /// DES, DES, Triple DES, Blowfish, AES 128, AES 192, AES 256); Blowfish keys take any length.
        /// </summary>
        public static string CheckandAddKeyLength(string strKey, int iMethod)
        {
            int[] iKeyLengths = { 8, 8, 24, 0, 16, 24, 32 };
            if (iMethod < 0 || iMethod >= iKeyLengths.Length || iKeyLengths[iMethod] == 0)
                return strKey;
            return strKey.PadRight(iKeyLengths[iMethod]);
        }
    }
}
