''' <summary>The rows of the catalogue that the wizard reads into memory.</summary>
Public Class SetNames
    ''' <summary>Every row of the BackupSet table: the selected paths, file types, exclusions and plug-ins of all sets.</summary>
    Public Shared Function GetBackupSets() As DataTable
        Return modClient.FillTable("SELECT * FROM BackupSet")
    End Function
End Class

''' <summary>
''' Sets the captions of the buttons of the next message box (for example Yes and No in the
''' user's language). The captions are kept for that message box.
''' </summary>
Public Class UniMsgBox
    Public Shared Captions As String()

    Public Shared Sub PatchMsgBox(ByVal buttons As String())
        Captions = buttons
    End Sub
End Class
