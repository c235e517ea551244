Imports System.Windows.Forms
Imports Xunit

Public Class RegistryAndKeyTests
    <Fact>
    Public Sub EncryptionKeyShorterThanItsMethodIsRefusedButAShortBlowfishKeyIsPadded()
        StartClient()
        Dim before As Object = Sql.Scalar("SELECT EncryptPW FROM Preferences")
        Dim d As New Global.QuadaVio.frmEncryption
        Try
            d.Show()
            ProgramFolder.Pump(200)
            Using w As New DialogWatcher(Sub(f) f.Close())
                ' Message boxes are answered No, and any other modal form is closed.
                w.Answer = DialogResult.No
                d.cmbEncryptionMethod.SelectedIndex = 4
                d.txtEncryptionKey.Text = "abc"
                d.btnApply.PerformClick()
                Assert.StartsWith("Warning: You must enter a valid  16 character", w.Messages.Single())
                Assert.Equal(before, Sql.Scalar("SELECT EncryptPW FROM Preferences"))
                d.cmbEncryptionMethod.SelectedIndex = 3
                d.txtEncryptionKey.Text = "abc"
                d.btnApply.PerformClick()
            End Using
            Dim stored As String = Global.QuadaVio.DESBytesNew.DecryptStringNew(CStr(Sql.Scalar("SELECT EncryptPW FROM Preferences")))
            Assert.Equal("abc".PadRight(56, Chr(219)), stored)
            Assert.Equal(4, CInt(Sql.Scalar("SELECT EncryptMethod FROM Preferences")))
        Finally
            d.Close()
        End Try
    End Sub

    <Fact>
    Public Sub EncryptionKeyThatCannotBeSavedIsReportedAndTheDialogStaysOpen()
        StartClient()
        Dim saved As String = Global.QuadaVio.QuadaVio.clsProperty.ConnectionString
        ' The catalogue's server cannot be reached while the dialog saves.
        Global.QuadaVio.QuadaVio.clsProperty.ConnectionString = "Data Source=127.0.0.1,1;Initial Catalog=RBBACKUP;User ID=sa;Password=standin;Connect Timeout=2"
        Dim d As New Global.QuadaVio.frmEncryption
        Try
            d.Show()
            ProgramFolder.Pump(200)
            Using w As New DialogWatcher()
                d.cmbEncryptionMethod.SelectedIndex = 4
                d.txtEncryptionKey.Text = New String("k"c, 16)
                d.btnApply.PerformClick()
                d.btnApply.PerformClick()
                Assert.Equal(2, w.Messages.Where(Function(m) m.StartsWith("Encryption Options: ")).Count())
            End Using
            Assert.True(d.Visible)
        Finally
            Global.QuadaVio.QuadaVio.clsProperty.ConnectionString = saved
            d.Close()
        End Try
    End Sub
End Class
