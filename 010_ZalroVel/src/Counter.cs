/*
 * Holds the counters for a scan and load run. Each Counter instance has one private value that
 * changes atomically through Interlocked. The class also has shared static totals for files,
 * bytes, long paths, VSS outcomes and batch settings, which any code in the process can read or
 * assign directly.
 */
using System.Threading;
using System.Windows.Forms;
using System.Data.Linq;
using System.Data.OleDb;
using Microsoft.VisualBasic;

using System.ServiceProcess;
using GetDirectorySize;
using System.Data.SqlClient;
using VelreVel;
using System.Drawing.Drawing2D;
using ScanLibrary;
using RBSysLibNet82;

namespace ZalroVel
{
    public class Counter
    {
        // current value of the counter
        private int iValue = 0;

        //Increment counter
        public int Add_Increment()
        {
            // Interlocked.Increment adds one and returns the new value in one atomic step. Two
            // threads calling at once on a value of 0 therefore get 1 and 2, never both 1.
            return Interlocked.Increment(ref iValue);
        }

        // Decrement counter
        public int Add_Decrement()
        {
            // Returns the value after the decrement. Nothing stops it at zero, so one more call
            // than Add_Increment leaves it at -1.
            return Interlocked.Decrement(ref iValue);
        }
        public void Reset()
        {
            iValue = 0;
        }
        public static int Files_Scanned = 0;
        public static int Files_Inserted = 0;
        public static int Files_Skipped = 0;
        public static int Scan_ExcpCount = 0;
        public static int LongPath_Files_Count = 0;
        public static int Files_Inserted_Excp = 0;
        /// <summary>
        /// Byte totals are doubles, so they can pass the int range, but whole numbers stay exact
        /// only up to 2^53.
        /// </summary>
        public static double Bytes_Scanned = 0;
        public static double Bytes_Inserted = 0;
        public static string Scan_Duration = "";
        public static string Scan_Current_Filename = "";
        /// <summary>
        /// Starts at int.MaxValue, the largest int, until a caller assigns a batch size.
        /// </summary>
        public static int Files_Per_Batch = int.MaxValue;
        public static short LongPathFile_CharLimit = 255;
        public static int VSS_Count = 0;   //for vss logging count 
        public static int VSS_Success = 0; //for vss logging count 
        public static int VSS_Failed = 0;  //for vss logging count 
        //For BMR backup stats only
        public static int BMR_Files_Scanned = 0;
    }
}
