/*
 * Keeps the current backup set's values in static fields, one shared copy per process, so they
 * describe only one set at a time. String fields start empty rather than null, and the few
 * non-zero defaults below stay in place until something assigns them.
 */
using System;

namespace ZalroVel
{
    /// <summary>The backup set of this run, read from SetNames/BackupSet (get_BackupSet_Info) and the registry.</summary>
    public class BackupSet_Info
    {
        public static int SetNameID;
        public static string BackupSetName = "";
        public static int BackupType;
        public static bool AutoSelect;
        public static bool BMR;
        public static bool BackupAudit;
        public static string Next_Extension = "";
        public static string Next_SubFolder = "";
        public static string Prev_SubFolder = "";
        public static bool Incremental_FirstTime;
        public static DateTime FastPickDate = DateTime.MinValue;
        public static string Temp_Folder = "";
        public static string Cache_Folder = "";
        public static string Long_Path = "";
        /// <summary>
        /// Starts at 150 until something assigns it.
        /// </summary>
        public static int Long_Path_Length = 150;
        /// <summary>
        /// Both this and PL_Dep_Folder start as "Full" until something assigns them.
        /// </summary>
        public static string PL_Bkup_Type = "Full";
        public static string PL_Dep_Folder = "Full";
        public static string SQL_Instance = "";
        public static string SQL_User = "";
        public static string SQL_Pass = "";
    }
}
