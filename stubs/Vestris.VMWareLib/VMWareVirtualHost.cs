// Stand-in for VMware Workstation as the VIX wrapper Vestris.VMWareLib drives it: the virtual machines are the
// .vmx files under VirtualMachinesFolder (Workstation's "Documents\Virtual Machines" unless set); a machine runs
// while its "<name>.vmx.lck" folder, which Workstation keeps beside an open machine, exists.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Vestris.VMWareLib
{
    public class VMWareVirtualHost : IDisposable
    {
        public static string VirtualMachinesFolder { get; set; } =
            Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Virtual Machines");

        private bool connected;

        /// <summary>
        /// This only sets a flag and cannot fail here, whereas VMWareLib connects to the VIX host
        /// service and throws when it cannot.
        /// </summary>
        public void ConnectToVMWareWorkstation() => connected = true;

        public void Disconnect() => connected = false;

        public VMWareVirtualMachine Open(string fileName)
        {
            CheckConnected();
            string path = VmxFile.LocalPath(fileName);
            if (!File.Exists(path))
                throw new VMWareException("Error opening " + fileName + ": The file was not found");
            return new VMWareVirtualMachine(Path.GetFullPath(path));
        }

        public IEnumerable<VMWareVirtualMachine> RunningVirtualMachines
        {
            get
            {
                CheckConnected();
                if (!Directory.Exists(VirtualMachinesFolder))
                    return new VMWareVirtualMachine[0];
                // Only machines whose .vmx files lie under VirtualMachinesFolder are found here,
                // whereas Workstation reports its running machines wherever their files are.
                return Directory.GetFiles(VirtualMachinesFolder, "*.vmx", SearchOption.AllDirectories)
                    .Select(f => new VMWareVirtualMachine(Path.GetFullPath(f))).Where(vm => vm.IsRunning).OrderBy(vm => vm.PathName).ToList();
            }
        }

        private void CheckConnected()
        {
            if (!connected)
                throw new InvalidOperationException("This function requires a connection to a host.");
        }

        public void Dispose() => Disconnect();
    }

    public class VMWareException : Exception
    {
        public VMWareException(string message) : base(message) { }
    }

    public class VMWareVirtualMachine : IDisposable
    {
        internal VMWareVirtualMachine(string pathName)
        {
            PathName = pathName;
            Snapshots = new VMWareRootSnapshotCollection(this);
        }

        public string PathName { get; }

        public bool IsRunning => Directory.Exists(PathName + ".lck");

        /// <summary>The memory of the machine in MB, its "memsize" setting.</summary>
        public int MemorySize => int.TryParse(VmxFile.Read(PathName).TryGetValue("memsize", out var size) ? size : null, out int mb) ? mb : 0;

        public VMWareRootSnapshotCollection Snapshots { get; }

        public void Dispose() { }
    }
}
