' Checks for, creates and removes Windows shell shortcut (.lnk) files in a given folder, using the
' Windows Script Host shortcut object. Both Exists overloads and Update build the shortcut path
' the same way, from the folder and the file name part of LinkPathName. A link that Update creates
' is therefore the one that Exists reports.
Option Strict On
Option Explicit On 
Imports System.IO
Imports IWshRuntimeLibrary
Public Class Link

    Public Shared Function Exists(ByVal DirectoryPath As String, ByVal LinkPathName As String) As Boolean
        Dim info As New FileInfo(LinkPathName)
        Dim linkfullname As String
        Dim linkinfo As FileInfo
        Dim directory As New DirectoryInfo(DirectoryPath)
        ' The directory part of LinkPathName is dropped and only its name is kept. For example,
        ' folder C:\Users\Public\Desktop with LinkPathName D:\Apps\Backup gives a shortcut file
        ' Backup.lnk inside that folder.
        linkfullname = String.Concat(New String() {directory.FullName, "\\", info.Name, ".lnk"})
        linkinfo = New FileInfo(linkfullname)
        Return linkinfo.Exists
    End Function

    ''' <summary>
    ''' Resolves a special folder such as the desktop to its path, then delegates to the string
    ''' overload.
    ''' </summary>
    Public Shared Function Exists(ByVal folder As Environment.SpecialFolder, ByVal LinkPathName As String) As Boolean
        Return Exists(Environment.GetFolderPath(folder), LinkPathName)
    End Function

    Public Shared Sub Update(ByVal DirectoryPath As String, ByVal TargetPathName As String, ByVal LinkPathName As String, ByVal SetName As String, ByVal Create As Boolean)
        Dim info As New FileInfo(LinkPathName)
        Dim linkfullname As String
        Dim linkinfo As FileInfo
        Dim directory As New DirectoryInfo(DirectoryPath)
        linkfullname = String.Concat(New String() {directory.FullName, "\\", info.Name, ".lnk"})
        linkinfo = New FileInfo(linkfullname)
        ' With Create set, an existing shortcut is left untouched rather than rewritten. With it
        ' cleared, the shortcut is deleted if present. Failures in either branch are shown in a
        ' message box and not rethrown.
        If Create Then
            If linkinfo.Exists Then
                Return
            End If
            Try
                Dim shell As New WshShell
                Dim link As IWshShortcut = CType(shell.CreateShortcut(linkinfo.FullName), IWshShortcut)
                link.TargetPath = TargetPathName
                ' The target is started with the argument run followed by the set name, e.g.
                ' SetName Daily gives run Daily.
                link.Arguments = "run " & SetName.ToString
                link.IconLocation = Application.StartupPath & "\RBIcon.ico"
                link.Save()
            Catch
                MessageBox.Show("Unable to create link in special directory: " & linkfullname, "Shell Link Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Else
            If linkinfo.Exists Then
                Try
                    linkinfo.Delete()
                Catch
                    MessageBox.Show("Error deleting link in special directory: " & linkfullname, "Shell Link Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            End If
        End If
    End Sub
End Class
