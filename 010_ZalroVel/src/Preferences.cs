namespace ZalroVel
{
    /// <summary>The client's row of the Preferences table (getpreftabdatils).</summary>
    public class Preferences
    {
        public static string TempPath = "";
        public static string EncryptPW = "";
        public static int EncryptMethod;
        public static string PatchRefPath = "";
        public static string FtpUserName = "";
    }
}
