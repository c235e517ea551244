' Example: lists the running virtual machines and backs one up by snapshot and full clone, as the client's
' VMware plug-in does. It first makes the machines that the stand-in of VMware Workstation serves: a folder of
' .vmx files, one of them running (its .vmx.lck folder beside it).
Imports System.IO
Imports Vestris.VMWareLib
Imports VMBackup

Module Program
    Sub Main(args As String())
        Dim root As String = If(args.Length > 0, Path.GetFullPath(args(0)), Path.Combine(Path.GetTempPath(), "VMBackupExample"))
        Dim machines As String = Path.Combine(root, "Virtual Machines")
        Dim vmx As String = MakeMachine(machines, "Win10", "Windows 10 Office", True)
        MakeMachine(machines, "Ubuntu", "Ubuntu Build", False)
        VMWareVirtualHost.VirtualMachinesFolder = machines

        Dim tasks As New vmwaretasks()
        Console.WriteLine("VMware Workstation version (0 = none): " & tasks.VMWareVersion())
        Console.WriteLine("Running: " & String.Join(", ", tasks.GetRunningVirtualMachines()))
        Console.WriteLine("Display names: " & String.Join(", ", tasks.GetRunningVirtualMachinesDisplayName()))
        Console.WriteLine("Snapshot only: " & tasks.BackupVirtualMachines(vmx))

        Dim cloneFolder As String = tasks.GeneratePath(Path.Combine(root, "Backup"))
        tasks.CreateSnapShot(vmx, cloneFolder)
        Do
            Threading.Thread.Sleep(100)
            Console.WriteLine(tasks.VMStatus & " " & tasks.VMProgress & "%")
        Loop Until tasks.VMStatus = "Completed" Or tasks.VMStatus = "Error"
        For Each file As String In Directory.GetFiles(cloneFolder)
            Console.WriteLine("Clone file: " & Path.GetFileName(file))
        Next
        Console.WriteLine("Clone: " & tasks.ReadvmxFileforRunningVirtualMachines(Directory.GetFiles(cloneFolder, "*.vmx")(0)) & tasks.VMError)
        Console.WriteLine("Restore snapshot found: " & tasks.RestoreVirtualMachines(vmx))
        ' The user takes the snapshot that the restore looks for, in Workstation.
        Using workstation As New VMWareVirtualHost()
            workstation.ConnectToVMWareWorkstation()
            workstation.Open(vmx).Snapshots.CreateSnapshot("Alex Test Snapshot", "", 1, 120)
        End Using
        Console.WriteLine("Restore snapshot found: " & tasks.RestoreVirtualMachines(vmx))
    End Sub

    Function MakeMachine(folder As String, name As String, displayName As String, running As Boolean) As String
        Dim dir As String = Path.Combine(folder, name)
        Directory.CreateDirectory(dir)
        Dim vmx As String = Path.Combine(dir, name & ".vmx")
        File.WriteAllLines(vmx, {".encoding = ""UTF-8""", "config.version = ""8""", "displayName = """ & displayName & """",
                                 "memsize = ""2048""", "scsi0:0.fileName = """ & name & ".vmdk"""})
        File.WriteAllText(Path.Combine(dir, name & ".vmdk"), "disk of " & name)
        If running Then Directory.CreateDirectory(vmx & ".lck")
        Return vmx
    End Function
End Module
