Imports System.IO
Imports Microsoft.Win32
Imports Vestris.VMWareLib
Imports Xunit

''' <summary>
''' The machines are .vmx files in a folder of this test's own, served by the stand-in of VMware Workstation;
''' the tests of one class run one after the other, as they share that folder and the registry key.
''' </summary>
Public Class VMTasksTests
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets a unique temporary root, and xUnit builds one instance per test, so every
    ''' test starts from fresh machine folders.
    ''' </summary>
    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "VMBackup.Tests." & Guid.NewGuid().ToString("N"))
    Private ReadOnly win10, ubuntu As String
    Private ReadOnly tasks As New vmwaretasks()

    Public Sub New()
        ' The folder is set on the type rather than on an instance, so it is shared state; this is
        ' why the tests of this class must not run in parallel.
        VMWareVirtualHost.VirtualMachinesFolder = Path.Combine(root, "Virtual Machines")
        win10 = MakeMachine("Win10", "Windows 10", True)
        ubuntu = MakeMachine("Ubuntu", "Ubuntu", False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(root, True)
    End Sub

    Private Function MakeMachine(name As String, displayName As String, running As Boolean) As String
        Dim dir As String = Path.Combine(VMWareVirtualHost.VirtualMachinesFolder, name)
        Directory.CreateDirectory(dir)
        Dim vmx As String = Path.Combine(dir, name & ".vmx")
        File.WriteAllLines(vmx, {".encoding = ""UTF-8""", "displayName = """ & displayName & """", "memsize = ""1024""",
                                 "annotation = ""Clone of the build machine""", "scsi0:0.fileName = """ & name & ".vmdk"""})
        File.WriteAllText(Path.Combine(dir, name & ".vmdk"), "disk")
        ' Win10 starts as running and Ubuntu as stopped.
        If running Then Directory.CreateDirectory(vmx & ".lck")
        Return vmx
    End Function

    <Fact>
    Public Sub ListsOnlyTheRunningMachinesByPathAndByDisplayName()
        Directory.CreateDirectory(ubuntu & ".lck")
        ' Both machines now carry a lock folder, so both are listed: by .vmx path here and by
        ' displayName next, Ubuntu first in each.
        Assert.Equal({ubuntu, win10}, tasks.GetRunningVirtualMachines())
        Assert.Equal({"Ubuntu", "Windows 10"}, tasks.GetRunningVirtualMachinesDisplayName())
        Directory.Delete(ubuntu & ".lck")
        Directory.Delete(win10 & ".lck")
        ' With both lock folders removed, nothing is listed.
        Assert.Empty(tasks.GetRunningVirtualMachines())
    End Sub

    <Fact>
    Public Sub ListsARunningMachineByTheDisplayNameOnTheFirstLineOfItsSettings()
        Directory.Delete(win10 & ".lck")
        ' The rewritten settings put displayName on the first line, and the name comes back
        ' without its quotes.
        File.WriteAllLines(ubuntu, {"displayName = ""Ubuntu Server""", "memsize = ""1024"""})
        Directory.CreateDirectory(ubuntu & ".lck")
        Assert.Equal({"Ubuntu Server"}, tasks.GetRunningVirtualMachinesDisplayName())
    End Sub

    <Fact>
    Public Sub ClonesAMachineInTheBackgroundWithoutCloneOfInItsSettings()
        Dim folder As String = tasks.GeneratePath(Path.Combine(root, "Backup"))
        ' CreateSnapShot returns True straight away and clones in the background; the loop polls
        ' VMStatus for up to 100 × 100 ms = 10 seconds.
        Assert.True(tasks.CreateSnapShot(win10, folder))
        Dim waited As Integer = 0
        While tasks.VMStatus <> "Completed" AndAlso tasks.VMStatus <> "Error" AndAlso waited < 100
            Threading.Thread.Sleep(100)
            waited += 1
        End While
        Assert.Equal("Completed", tasks.VMStatus)
        Assert.Equal(100, tasks.VMProgress)
        Dim clone As String = File.ReadAllText(Path.Combine(folder, "Clone.vmx"))
        Assert.Contains("displayName = ""Windows 10""", clone)
        ' The annotation loses its "Clone of " prefix in the clone: "Clone of the build machine"
        ' becomes "the build machine".
        Assert.Contains("annotation = ""the build machine""", clone)
        Assert.True(File.Exists(Path.Combine(folder, "Win10.vmdk")))
    End Sub

    <Fact>
    Public Sub AFailedCloneReportsErrorAndResetsTheProgress()
        ' A missing .vmx makes FullSnapshotClone return False, set VMStatus to "Error" and
        ' VMProgress back to 0, and write VMError, ending with the method name, into the log file
        ' named by strLog.
        Assert.False(tasks.FullSnapshotClone(Path.Combine(root, "missing.vmx"), Path.Combine(root, "Backup")))
        Assert.Equal("Error", tasks.VMStatus)
        Assert.Equal(0, tasks.VMProgress)
        Assert.EndsWith(" in FullSnapshotClone()", tasks.VMError)
        Assert.Contains(tasks.VMError, File.ReadAllText(tasks.strLog))
    End Sub

    <Fact>
    Public Sub TakesASnapshotOnlyAndFindsTheRestoreSnapshotByName()
        Assert.True(tasks.BackupVirtualMachines(ubuntu))
        ' The backup adds a snapshot to the machine's .vmsd file, and that snapshot's displayName
        ' begins with "ObraVik_".
        Assert.Contains("displayName = ""ObraVik_", File.ReadAllText(Path.ChangeExtension(ubuntu, ".vmsd")))
        Assert.False(tasks.BackupVirtualMachines(Path.Combine(root, "missing.vmx")))
        ' Restore needs a snapshot with one particular name, which the backup snapshot doesn't
        ' carry, so restore fails until the test creates that snapshot below.
        Assert.False(tasks.RestoreVirtualMachines(ubuntu))
        Using host As New VMWareVirtualHost()
            host.ConnectToVMWareWorkstation()
            host.Open(ubuntu).Snapshots.CreateSnapshot("Alex Test Snapshot", "", 1, 120)
        End Using
        Assert.True(tasks.RestoreVirtualMachines(ubuntu))
    End Sub

    <Fact>
    Public Sub ReadsTheWorkstationVersionFromTheRegistry()
        Const key As String = "Software\VMware, Inc.\VMware Workstation"
        ' Keeps any installed ProductVersion so the Finally block can put it back.
        Dim installed As Object = Registry.GetValue("HKEY_LOCAL_MACHINE\" & key, "ProductVersion", Nothing)
        Try
            Registry.LocalMachine.CreateSubKey(key).SetValue("ProductVersion", "12.5.9")
            ' "12.5.9" gives "12.5", keeping only the major and minor numbers.
            Assert.Equal("12.5", tasks.VMWareVersion())
            Registry.LocalMachine.CreateSubKey(key).SetValue("ProductVersion", "7.1.4")
            ' "7.1.4" gives "0", and so does a missing key further on.
            Assert.Equal("0", tasks.VMWareVersion())
            Registry.LocalMachine.DeleteSubKeyTree(key, False)
            Assert.Equal("0", tasks.VMWareVersion())
        Finally
            ' When no version was installed before, the key stays deleted.
            If installed IsNot Nothing Then Registry.LocalMachine.CreateSubKey(key).SetValue("ProductVersion", installed)
        End Try
    End Sub
End Class
