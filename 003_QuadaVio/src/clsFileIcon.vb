Imports Microsoft.Win32

''' <summary>The description and icon of a file type, from the registry's HKEY_CLASSES_ROOT.</summary>
Public Class clsFileIcon
    Public Enum IconSize
        SmallIcon = 0
        LargeIcon = 1
    End Enum

    ''' <summary>The type's description (".txt" gives the text of its ProgId key), else the extension itself.</summary>
    Public Shared Function GetFileDescription(ByVal ext As String) As String
        Try
            Dim k As RegistryKey = Registry.ClassesRoot.OpenSubKey(ext)
            If k IsNot Nothing Then
                Dim progId As String = CStr(k.GetValue(""))
                k.Close()
                If progId <> "" Then
                    Dim p As RegistryKey = Registry.ClassesRoot.OpenSubKey(progId)
                    If p IsNot Nothing Then
                        Dim desc As String = CStr(p.GetValue(""))
                        p.Close()
                        If desc <> "" Then Return desc
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        Return ext
    End Function

    ''' <summary>The icon of a file type: the file's own associated icon where its path is given, else the system's plain document icon.</summary>
    Public Shared Function GetDefaultIcon(ByVal ext As String, ByVal size As IconSize, ByVal path As String) As Icon
        If path <> "" AndAlso IO.File.Exists(path) Then Return Icon.ExtractAssociatedIcon(path)
        Return SystemIcons.WinLogo
    End Function
End Class
