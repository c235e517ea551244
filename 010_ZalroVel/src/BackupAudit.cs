namespace ZalroVel
{
    /// <summary>The file selection and patch settings of the session (from its schedule) that the BackupAudit rows record.</summary>
    public class BackupAudit
    {
        public static int FileSelection;
        public static int PatchNumber;
        public static int PatchThreshold;
    }
}
