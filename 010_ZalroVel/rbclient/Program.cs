// rbclient.exe: what the client program (003) and its schedules start to run a backup set:
// "run <set>", "runSIM <set>" or "runc2d$$<set>$$<path>". The backup window of part 010 reads
// "<SetNameID> <flag>" from its own command line, so the set's name is looked up in the client
// catalogue and rbclient starts itself again with those two arguments, which open the window.
using System;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using Microsoft.Win32;
using ZalroVel;

namespace rbclient
{
    internal static class Program
    {
        private const string SETTINGS = @"SOFTWARE\FennoVik, Inc.\QuadaVio\Settings";

        [STAThread]
        private static int Main(string[] args)
        {
            // 003 starts "<AppFolder>\rbclient.exe"; under Mono the folder of such a path is not
            // where the runtime looks for the client's assemblies, so they are looked up beside
            // this program.
            AppDomain.CurrentDomain.AssemblyResolve += (s, e) =>
            {
                string file = Path.Combine(Path.GetDirectoryName(typeof(Program).Assembly.Location), new System.Reflection.AssemblyName(e.Name).Name + ".dll");
                return File.Exists(file) ? System.Reflection.Assembly.LoadFrom(file) : null;
            };
            return Run(args);
        }

        [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
        private static int Run(string[] args)
        {
            int id;
            if (args.Length == 2 && int.TryParse(args[0], out id))
            {
                Application.EnableVisualStyles();
                Application.Run(new frmBackupProgress());
                return 0;
            }

            string line = string.Join(" ", args);
            string set, c2dPath = null;
            if (line.StartsWith("runc2d$$", StringComparison.OrdinalIgnoreCase))
            {
                string[] parts = line.Split(new[] { "$$" }, StringSplitOptions.None);
                if (parts.Length < 3) return 1;
                set = parts[1];
                c2dPath = parts[2];
            }
            else if (line.StartsWith("runSIM ", StringComparison.OrdinalIgnoreCase)) set = line.Substring(7);
            else if (line.StartsWith("run ", StringComparison.OrdinalIgnoreCase)) set = line.Substring(4);
            else return 1;

            id = FindSetNameID(set.Trim());
            if (id <= 0) return 2;
            if (c2dPath != null) PrepareCopyToDisk(c2dPath);

            Process run = Process.Start(new ProcessStartInfo(Application.ExecutablePath, id + " N") { UseShellExecute = false });
            run.WaitForExit();
            return run.ExitCode;
        }

        /// <summary>The set's ID in SetNames of the client catalogue that the settings point at.</summary>
        internal static int FindSetNameID(string setName)
        {
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(SETTINGS))
            {
                if (key == null) return 0;
                DBConn.DB_Type = Convert.ToInt32(key.GetValue("DBType", "0"));
                // As the backup window reads it: ApplicationFolder, else ClientDB.
                DBConn.DB_Path = Convert.ToString(key.GetValue("ApplicationFolder", ""));
                if (string.IsNullOrEmpty(DBConn.DB_Path)) DBConn.DB_Path = Convert.ToString(key.GetValue("ClientDB", ""));
                DBConn.DB_Server = Convert.ToString(key.GetValue("DBServer", ""));
                DBConn.DB_User = Convert.ToString(key.GetValue("DBUser", ""));
                DBConn.DB_Pass = Convert.ToString(key.GetValue("DBPass", ""));
            }
            DBConn.ConnectionString = DBConn.DB_Type == (int)DBTypes.Access2K3DB
                ? "Provider=Microsoft.Jet.Oledb.4.0; Data Source=" + Path.Combine(DBConn.DB_Path, DBConn.DB_Name_OLDB) + "; Mode=16"
                : "Server=" + DBConn.DB_Server + ";database=" + DBConn.DB_Name_SQL +
                  (string.IsNullOrEmpty(DBConn.DB_User) ? ";Integrated security=SSPI" : ";uid=" + DBConn.DB_User + ";pwd=" + DBConn.DB_Pass);
            DataTable dt = TeldeLioDAL.get_Data("SELECT ID FROM SetNames WHERE Name = @Value", "SetNames", setName);
            return dt != null && dt.Rows.Count > 0 ? Convert.ToInt32(dt.Rows[0][0]) : 0;
        }

        /// <summary>
        /// A copy-to-disk run: the target path goes to the C2DPath setting and C2D.ini in the
        /// application folder makes the window run this one session to disk.
        /// </summary>
        private static void PrepareCopyToDisk(string path)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(SETTINGS))
                key.SetValue("C2DPath", path);
            File.WriteAllText(Path.Combine(DBConn.DB_Path, "C2D.ini"), "[C2D]\r\nPath=" + path + "\r\n");
        }
    }
}
