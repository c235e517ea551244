Imports System.IO

''' <summary>
''' Copies a folder with everything in it to another folder (the BitBackup folder when it is
''' moved), then raises Successful, or Failed with the reason.
''' </summary>
Public Class CopyFiles
    Public Event Successful()
    Public Event Failed(ByVal Reason As String)

    Public FromPath As String
    Public ToPath As String

    Public Sub StartCopying()
        Try
            CopyFolder(New DirectoryInfo(FromPath), ToPath)
        Catch ex As Exception
            RaiseEvent Failed(ex.Message)
            Exit Sub
        End Try
        RaiseEvent Successful()
    End Sub

    Private Sub CopyFolder(ByVal source As DirectoryInfo, ByVal destination As String)
        Directory.CreateDirectory(destination)
        For Each f As FileInfo In source.GetFiles()
            f.CopyTo(Path.Combine(destination, f.Name), True)
            frmBackupOptions.nFilesCopied += 1
        Next
        For Each d As DirectoryInfo In source.GetDirectories()
            CopyFolder(d, Path.Combine(destination, d.Name))
        Next
    End Sub
End Class

''' <summary>Estimates the files of a selection; the options form keeps one for the folder move.</summary>
Public Class cEstimator
End Class
