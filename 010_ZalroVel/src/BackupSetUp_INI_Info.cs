/*
 * Holds the run's BackupSetUp.ini tuning in static fields, so the whole process shares one copy,
 * and each field keeps its initial value until something assigns it.
 */
using System;

namespace ZalroVel
{
    /// <summary>The run's tuning from BackupSetUp.ini (get_BackupSetUpINI_Info).</summary>
    public class BackupSetUp_INI_Info
    {
        public static string BackupSetUpINI_Path = "";
        public static string BackupSetUpINI_Name = "";
        public static int BackupThreshold = 5000;
        /// <summary>
        /// Starts at DateTime.MinValue until something assigns it.
        /// </summary>
        public static DateTime DisableFirstFull_ModifiedDate = DateTime.MinValue;
        public static bool FastScan;
        public static string ScanMod = "";
        public static int FreeSpaceThreshold;
        public static double FreeSpaceThreshold_Bytes;
        public static int TempSpaceThreshold;
        public static double TempSpaceThreshold_Bytes;
    }
}
