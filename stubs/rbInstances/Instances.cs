// Stands in for the maker's rbInstances library, which lists the SQL Server instances of this machine: it reads
// the instance names that SQL Server setup records in the registry (InstalledInstances).
using System;
using System.Linq;
using Microsoft.Win32;

namespace rbInstances
{
    public class Instances
    {
        /// <summary>"MACHINE" for the default instance, "MACHINE\NAME" for a named one.</summary>
        public string[] GetInstances()
        {
            using (var k = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Microsoft SQL Server"))
            {
                var v = k?.GetValue("InstalledInstances");
                var names = v as string[] ?? (v == null ? new string[0] : v.ToString().Split(new[] { ' ', ';' }, StringSplitOptions.RemoveEmptyEntries));
                return names.Select(n => string.Equals(n, "MSSQLSERVER", StringComparison.OrdinalIgnoreCase)
                    ? Environment.MachineName : Environment.MachineName + "\\" + n).ToArray();
            }
        }
    }
}
