''' <summary>The rows of the catalogue that the wizard reads into memory.</summary>
Public Class SetNames
    ''' <summary>Every row of the BackupSet table: the selected paths, file types, exclusions and plug-ins of all sets.</summary>
    Public Shared Function GetBackupSets() As DataTable
        Return modClient.FillTable("SELECT * FROM BackupSet")
    End Function
End Class

''' <summary>
''' Sets the captions of the buttons of the next message box (for example Yes and No in the
''' user's language). Under Mono the message box is a managed form: once it shows, its buttons
''' take the captions in their order.
''' </summary>
Public Class UniMsgBox
    Public Shared Captions As String()
    Private Shared WithEvents watch As New Timer With {.Interval = 20}

    Public Shared Sub PatchMsgBox(ByVal buttons As String())
        Captions = buttons
        If Type.GetType("Mono.Runtime") IsNot Nothing Then watch.Start()
    End Sub

    Private Shared Sub watch_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles watch.Tick
        Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible AndAlso f.GetType().Name = "MessageBoxForm")
        If box Is Nothing Then Exit Sub
        watch.Stop()
        Dim shown As Button() = box.Controls.OfType(Of Button)().ToArray()
        For i As Integer = 0 To Math.Min(shown.Length, Captions.Length) - 1
            shown(i).Text = Captions(i)
        Next
    End Sub
End Class
