// Stand-in for the snapshots of a VMware Workstation machine (Vestris.VMWareLib): kept as Workstation keeps them,
// listed in "<name>.vmsd" beside the .vmx, each with the machine's settings saved in "<name>-Snapshot<uid>.vmsn";
// a full clone writes the snapshot's settings as a new machine named "Clone of ..." and copies its disks.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Vestris.VMWareLib
{
    /// <summary>
    /// Only Full is declared here; VMWareLib also offers a linked clone type.
    /// </summary>
    public enum VMWareVirtualMachineCloneType
    {
        Full
    }

    public class VMWareRootSnapshotCollection
    {
        private readonly VMWareVirtualMachine vm;

        internal VMWareRootSnapshotCollection(VMWareVirtualMachine vm) { this.vm = vm; }

        private string VmsdPath => Path.ChangeExtension(vm.PathName, ".vmsd");

        /// <summary>
        /// flags and timeoutInSeconds are ignored here, and only the .vmx settings are saved into
        /// the .vmsn file; VMware Workstation also preserves the disk state, and the memory when
        /// asked, at the moment of the snapshot.
        /// </summary>
        public void CreateSnapshot(string name, string description, int flags, int timeoutInSeconds)
        {
            var vmsd = File.Exists(VmsdPath) ? VmxFile.Read(VmsdPath) : new Dictionary<string, string>();
            int count = vmsd.TryGetValue("snapshot.numSnapshots", out var n) ? int.Parse(n) : 0;
            int uid = (vmsd.TryGetValue("snapshot.lastUID", out var last) ? int.Parse(last) : 0) + 1;
            string snapshotFile = Path.GetFileNameWithoutExtension(vm.PathName) + "-Snapshot" + uid + ".vmsn";
            File.Copy(vm.PathName, Path.Combine(Path.GetDirectoryName(vm.PathName), snapshotFile), true);
            vmsd["snapshot" + count + ".uid"] = uid.ToString();
            vmsd["snapshot" + count + ".filename"] = snapshotFile;
            vmsd["snapshot" + count + ".displayName"] = name;
            vmsd["snapshot" + count + ".description"] = description;
            vmsd["snapshot.numSnapshots"] = (count + 1).ToString();
            vmsd["snapshot.lastUID"] = uid.ToString();
            vmsd["snapshot.current"] = uid.ToString();
            VmxFile.Write(VmsdPath, vmsd);
        }

        public VMWareSnapshot GetNamedSnapshot(string name) =>
            Find(".displayName", name) ?? throw new VMWareException("The named snapshot does not exist: " + name);

        public VMWareSnapshot GetCurrentSnapshot()
        {
            string current = File.Exists(VmsdPath) && VmxFile.Read(VmsdPath).TryGetValue("snapshot.current", out var uid) ? uid : null;
            return Find(".uid", current) ?? throw new VMWareException("The virtual machine has no current snapshot");
        }

        /// <summary>The snapshot "snapshotN" whose setting snapshotN&lt;setting&gt; holds the value.</summary>
        private VMWareSnapshot Find(string setting, string value)
        {
            if (!File.Exists(VmsdPath))
                return null;
            var vmsd = VmxFile.Read(VmsdPath);
            string key = vmsd.Keys.FirstOrDefault(k => k.StartsWith("snapshot") && k.EndsWith(setting) && vmsd[k] == value);
            if (key == null)
                return null;
            string file = vmsd[key.Substring(0, key.Length - setting.Length) + ".filename"];
            return new VMWareSnapshot(vm, Path.Combine(Path.GetDirectoryName(vm.PathName), file));
        }
    }

    public class VMWareSnapshot : IDisposable
    {
        private readonly VMWareVirtualMachine vm;
        private readonly string settingsFile;

        internal VMWareSnapshot(VMWareVirtualMachine vm, string settingsFile)
        {
            this.vm = vm;
            this.settingsFile = settingsFile;
        }

        /// <summary>Makes a new machine at destConfigPathName from this snapshot, with a copy of each of its disks.</summary>
        public void Clone(VMWareVirtualMachineCloneType cloneType, string destConfigPathName, int timeoutInSeconds)
        {
            // The disks are copied as they are now, not as they were when the snapshot was taken,
            // so unlike a real full clone of a snapshot the new machine gets the current disk
            // contents; cloneType and timeoutInSeconds are ignored.
            string dest = VmxFile.LocalPath(destConfigPathName), destFolder = Path.GetDirectoryName(Path.GetFullPath(dest));
            var settings = VmxFile.Read(settingsFile);
            settings["displayName"] = "Clone of " + (settings.TryGetValue("displayName", out var name) ? name : Path.GetFileNameWithoutExtension(vm.PathName));
            foreach (string disk in settings.Where(s => s.Key.EndsWith(".fileName") && s.Value.EndsWith(".vmdk")).Select(s => s.Value).ToList())
                File.Copy(Path.Combine(Path.GetDirectoryName(vm.PathName), disk), Path.Combine(destFolder, disk), true);
            VmxFile.Write(dest, settings);
        }

        public void Dispose() { }
    }

    /// <summary>The settings files of VMware: one key = "value" a line.</summary>
    internal static class VmxFile
    {
        public static string LocalPath(string path) => path.Replace('\\', Path.DirectorySeparatorChar);

        public static Dictionary<string, string> Read(string path)
        {
            var settings = new Dictionary<string, string>();
            foreach (string line in File.ReadAllLines(path))
            {
                int eq = line.IndexOf('=');
                if (eq > 0)
                    settings[line.Substring(0, eq).Trim()] = line.Substring(eq + 1).Trim().Trim('"');
            }
            return settings;
        }

        public static void Write(string path, Dictionary<string, string> settings) =>
            File.WriteAllLines(path, settings.Select(s => s.Key + " = \"" + s.Value + "\""));
    }
}
