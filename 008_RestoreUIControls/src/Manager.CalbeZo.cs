using RBSysLibNet82;

namespace Restore.UIControls
{
    /// <summary>
    /// The members of Manager that the catalogue-recovery steps of CalbeZo's frmEncryptionKey call. Nothing opens that
    /// form (it comes from another version), so these are only what its steps need to compile.
    /// </summary>
    public partial class Manager
    {
        public static bool bsDRLog;
        public static string sCommArg;

        public static string DevLog => sDEVLOG;

        public static bool DecompressFile(string strSource, string strDestFolder, string strKey, ref string strFileName, ref string strComment, ref string strErr)
        {
            return new cCryptoSys().Unzip(strSource, strDestFolder, strKey, ref strFileName, ref strComment, ref strErr);
        }

        public static string ConvertKeytoText(string strKey) => new cCryptoSys().HexToString(strKey);

        public static string CheckandAddKeyLength(string strKey, int iMethod) => strKey;
    }
}
