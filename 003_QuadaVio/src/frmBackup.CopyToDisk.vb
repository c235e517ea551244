' Partial frmBackup code that starts a copy-to-disk run for the selected backup set, sets up the
' folder view overlay icons and the file-type list, fixes up a typed extension, and opens a client
' form when this form closes. The copy-to-disk handler first reads the set's Suspended flag from
' the schedule data. It then either offers the path stored in clsProperty.strc2dPath or asks for a
' folder, and passes the work to rbclient.exe as a separate process. Failures inside the Try
' blocks are written to cLog rather than shown to the user.
Imports System.IO
Imports Microsoft.Win32
Imports System.Threading.Thread
Imports Wmi = System.Management
Imports System.Security.Principal
Imports System.ComponentModel
Imports System.Threading
Imports System.Globalization.CultureInfo
Imports LogicNP.FolderViewControl
Imports RBSEClient
Imports QuadaVio.QuadaVio

Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form


#Region " Windows Form Designer generated code "

#End Region

    ''' <summary>
    ''' The suspended and unsuspended branches repeat the same steps, except that a suspended set
    ''' needs an extra Yes first, so a change to one branch usually needs the same change in the
    ''' other.
    ''' </summary>
    Private Sub btnCopyToDisk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCopyToDisk.Click
        Dim Suspended As String
        Dim pathc2d As String
        Dim r As System.Data.IDataReader
        Dim strVal As String
        Dim strFunctionName As String = "QuadaVio.btnCopyToDisk_Click"

        ' The lookup runs before the Try, so an error while reading the schedule is not logged by
        ' the Catch below. Only the first row whose Name equals BUSetName is used. If no row
        ' matches, Suspended stays Nothing, which VB compares as an empty string, so the set is
        ' treated as not suspended.
        r = RDAL.LoadScheduleValues()
        Do While r.Read
            strVal = r("Name")
            If (Rdal.BUSetName = strVal) Then
                Suspended = Convert.ToString(r("Suspended"))
                Exit Do
            End If
        Loop
        ' The reader is closed before any dialog opens, so it is not held open while the user
        ' answers.
        r.Close()

        Try
            ' Only the exact text "True" counts as suspended. Convert.ToString of a Boolean True
            ' gives "True", but a value such as "true" or "1" takes the normal path.
            If Suspended <> "True" Then
                ' A stored path is offered first. Yes launches the client and returns at once, so
                ' frmClient.timerBackupLog is not enabled on that route. No falls through to the
                ' folder browser.
                If clsProperty.strc2dPath <> "" Then
                    If MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "PathChoosenMsg", "The Path you have choosen for the local backup is:") & ": " & clsProperty.strc2dPath.ToString() & ".  " & GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "YesToConfirm", "Click Yes to Confirm, No to Change"), GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "CopyToDisk", "Copy-to-Disk"), MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                        modRBackup.CheckClientProcess()
                        ' The client takes one argument of fields joined by "$$", quoted so that a
                        ' space does not split it; a trailing backslash is doubled so that it does
                        ' not escape the closing quote. The set name is trimmed but the path is not,
                        ' so set "Daily " with path D:\Bk gives "runc2d$$Daily$$D:\Bk".
                        System.Diagnostics.Process.Start(clsProperty.AppFolder & "\rbclient.exe", """runc2d$$" & Trim(Rdal.BUSetName) & "$$" & clsProperty.strc2dPath.ToString() & If(clsProperty.strc2dPath.EndsWith("\"), "\", "") & """")
                        Exit Sub
                    Else
                        pathc2d = ""
                    End If
                Else
                    ' PatchMsgBox receives the localized Yes and No captions just before the
                    ' MsgBox that follows. Any answer other than Yes ends the handler with nothing
                    ' started.
                    UniMsgBox.PatchMsgBox(New String() {GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnYes", "Yes"), GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnNo", "No")})
                    If (MsgBox(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "CopyToDiskMsg", "Do you wish to do a Copy-To-Disk Backup?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "CopyToDisk", "Copy-to-Disk")) <> MsgBoxResult.Yes) Then
                        Exit Sub
                    End If
                End If
' This is the retry point: each No at the confirmation jumps back here and reopens the browser,
' until the user confirms a path or leaves it blank.
GotoHere:
                ' Reset clears the previous SelectedPath, so cancelling the browser yields an
                ' empty path and ends the loop.
                dlgFolderBrowser.Reset()
                dlgFolderBrowser.ShowDialog()
                pathc2d = dlgFolderBrowser.SelectedPath
                ' A blank path, such as one left by Cancel, skips the launch, but the log timer
                ' below is still enabled.
                If Trim(pathc2d) <> "" Then
                    If MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "PathChoosenMsg", "The Path you have choosen for the local backup is:") & ": " & pathc2d.ToString() & ".  " & GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "YesToConfirm", "Click Yes to Confirm, No to Change"), GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "CopyToDisk", "Copy-to-Disk"), MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                        modRBackup.CheckClientProcess()
                        System.Diagnostics.Process.Start(clsProperty.AppFolder & "\rbclient.exe", """runc2d$$" & Trim(Rdal.BUSetName) & "$$" & pathc2d & If(pathc2d.EndsWith("\"), "\", "") & """")
                    Else
                        pathc2d = ""
                        GoTo GotoHere
                    End If
                End If
                ' This line is reached after a browsed-path launch or an empty selection, but not
                ' after a stored-path launch, which returns earlier.
                frmClient.timerBackupLog.Enabled = True
            Else
                ' For a suspended set, No ends the handler. Yes runs the same stored-path, prompt
                ' and browser steps as the other branch.
                If System.Windows.Forms.MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "Suspend", "The BackupSet selected is suspended ,Click 'Yes' to run the BackupJob and 'No' to exit the Operation"), "SimpleInterface", MessageBoxButtons.YesNo, MessageBoxIcon.Information) = Windows.Forms.DialogResult.Yes Then
                    If clsProperty.strc2dPath <> "" Then
                        If MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "PathChoosenMsg", "The Path you have choosen for the local backup is:") & ": " & clsProperty.strc2dPath.ToString() & ".  " & GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "YesToConfirm", "Click Yes to Confirm, No to Change"), GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "CopyToDisk", "Copy-to-Disk"), MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                            modRBackup.CheckClientProcess()
                            System.Diagnostics.Process.Start(clsProperty.AppFolder & "\rbclient.exe", """runc2d$$" & Trim(Rdal.BUSetName) & "$$" & clsProperty.strc2dPath.ToString() & If(clsProperty.strc2dPath.EndsWith("\"), "\", "") & """")
                            Exit Sub
                        Else
                            pathc2d = ""
                        End If
                    Else
                        UniMsgBox.PatchMsgBox(New String() {GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnYes", "Yes"), GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnNo", "No")})
                        If (MsgBox(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "CopyToDiskMsg", "Do you wish to do a Copy-To-Disk Backup?"), MsgBoxStyle.YesNo + MsgBoxStyle.Question, GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "CopyToDisk", "Copy-to-Disk")) <> MsgBoxResult.Yes) Then
                            Exit Sub
                        End If
                    End If
' Works the same way as GotoHere, for the suspended branch.
GotoHereSuspended:
                    dlgFolderBrowser.Reset()
                    dlgFolderBrowser.ShowDialog()
                    pathc2d = dlgFolderBrowser.SelectedPath
                    If Trim(pathc2d) <> "" Then
                        If MessageBox.Show(GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "PathChoosenMsg", "The Path you have choosen for the local backup is:") & ": " & pathc2d.ToString() & ".  " & GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "YesToConfirm", "Click Yes to Confirm, No to Change"), GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "CopyToDisk", "Copy-to-Disk"), MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then
                            modRBackup.CheckClientProcess()
                            System.Diagnostics.Process.Start(clsProperty.AppFolder & "\rbclient.exe", """runc2d$$" & Trim(Rdal.BUSetName) & "$$" & pathc2d & If(pathc2d.EndsWith("\"), "\", "") & """")
                        Else
                            pathc2d = ""
                            GoTo GotoHereSuspended
                        End If
                    End If
                    frmClient.timerBackupLog.Enabled = True
                Else
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            ' The entry records the time, the product version and the message. No dialog is shown,
            ' and a client that was already started keeps running.
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & strFunctionName & " : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' threadCulture must already be assigned, because IsAlive is read without a Nothing check. A
    ''' new frmClient instance is created and shown each time this form closes.
    ''' </summary>
    Private Sub frmBackup_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        If threadCulture.IsAlive Then
            threadCulture.Abort()
        End If
        Dim objfrmClient As New frmClient
        objfrmClient.Show()
    End Sub

    ''' <summary>
    ''' Each embedded icon is added to folderView, and the value that SetOverlayIcon returns for it
    ''' is kept in excludeIconIndex or includeIconIndex. The checkg3216 icon is registered three
    ''' times, and each pass overwrites includeIconIndex before it is finally set to 3.
    ''' </summary>
    Private Sub SetIconIndex()
        Dim strIconPath As String
        Dim strFunctionName As String = "QuadaVio.SetIconIndex"
        Try
            ' GetManifestResourceStream returns Nothing for a name that is not embedded. New Icon
            ' then throws, which jumps to the Catch and skips every later step, including the list
            ' view setup.
            Dim IconStream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.redx3216.ico")
            excludeIconIndex = folderView.AddCustomIcon(New Icon(IconStream))
            IconStream.Close()
            ' The field holds the result of SetOverlayIcon, not the raw index that AddCustomIcon
            ' returned.
            excludeIconIndex = folderView.SetOverlayIcon(excludeIconIndex)

            IconStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.checkg3216.ico")
            includeIconIndex = folderView.AddCustomIcon(New Icon(IconStream))
            IconStream.Close()
            includeIconIndex = folderView.SetOverlayIcon(includeIconIndex)

            IconStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.checkg3216.ico")
            includeIconIndex = folderView.AddCustomIcon(New Icon(IconStream))
            IconStream.Close()
            includeIconIndex = folderView.SetOverlayIcon(includeIconIndex)

            IconStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.checkg3216.ico")
            includeIconIndex = folderView.AddCustomIcon(New Icon(IconStream))
            IconStream.Close()
            includeIconIndex = folderView.SetOverlayIcon(includeIconIndex)

            'To disable icon colour changing to green crosstick when user checks the subfolder
            'included/excluded
            includeIconIndex = 3

            'Add icons for user-defined file types
            strIconPath = Application.StartupPath & "\Img\UFileType.ico"
            ' The three file-type icons are loaded from the Img folder under the startup path in a
            ' fixed order: user-defined, then IE-defined, then E-defined. A missing file throws
            ' here and leaves lvUserTypes without its image lists and columns.
            Dim objTreeIcon As Icon = New Icon(strIconPath)
            Me.imgUserIconList.Images.Add(objTreeIcon)

            'Add icons for IE-defined file types
            strIconPath = Application.StartupPath & "\Img\iFileType.ico"
            Dim objIFileIcon As Icon = New Icon(strIconPath)
            Me.imgUserIconList.Images.Add(objIFileIcon)

            'Add icons for E-defined file types
            strIconPath = Application.StartupPath & "\Img\eFileType.ico"
            Dim objEFileIcon As Icon = New Icon(strIconPath)
            Me.imgUserIconList.Images.Add(objEFileIcon)

            ' The same image list serves both small and large views, so each item keeps the same
            ' icon index whichever view is used.
            lvUserTypes.SmallImageList = Me.imgUserIconList
            lvUserTypes.LargeImageList = Me.imgUserIconList
            lvUserTypes.View = View.Details
            ' Details view shows only the columns added here: a 300-pixel "File Type" column and a
            ' 150-pixel "Extension" column, both left aligned.
            lvUserTypes.Columns.Add("File Type", 300, HorizontalAlignment.Left)
            lvUserTypes.Columns.Add("Extension", 150, HorizontalAlignment.Left)

        Catch ex As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Module: " & strFunctionName & " : " & ex.Message)
        End Try
    End Sub

    Private Sub txtTypeExt_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTypeExt.LostFocus
        ' A dot is added only when the text has no dot anywhere. "txt" becomes ".txt", "tar.gz" is
        ' left unchanged, and an empty box becomes "." because InStr returns 0 for it.
        If InStr(txtTypeExt.Text, ".", CompareMethod.Text) = 0 Then
            txtTypeExt.Text = "." & txtTypeExt.Text

        End If
    End Sub

End Class
