' Builds and resets the backup-set wizard. It fills the file-type list from arrRegFileType and the
' predefined backup-set list from PreBackupset.ini, turning each ini line into one list item plus
' one or more FileSet records in arrFileSet. It marks folder tree nodes with include or exclude
' overlay icons and bold ancestors, switches the visible step panel, and restores every control to
' the advanced-setup defaults. PopulateFileSet reads arrPreBackupSet, which Read_Predefined_Set
' fills, so the file must be read first for the list to match it. Several methods re-invoke
' themselves on the UI thread when called from another thread.
Imports System.IO
Imports System.Security.Permissions

Imports RBackupDAL
Imports RBackupDAL.RBBusinessEntity
Imports RBackupDAL.RBDataLayer

Imports LogicNP.FolderViewControl

Imports RBSysLibNet
Imports RBSysLibNet.clsCommon
Imports RBSysLibNet.CShellFileOp
Imports RBSysLibNet.clsINIFile
Imports RBSysLibNet.clsTCPSendData
Imports WshShell = IWshRuntimeLibrary.WshShell


Namespace QuadaVio
    Partial Public Class frmBackupSet
        Inherits System.Windows.Forms.Form

#Region " Private Methods "

#Region " Populate File Type/Backup Set "

        ''' <summary>
        ''' Loads the include and exclude file-type icons into imgIconList. iIconIndex takes nIndex
        ''' and eIconIndex takes nIndex plus one, so these indexes point at the new images only if
        ''' nIndex equals the list's image count on entry.
        ''' </summary>
        Private Sub AddImgIconList1()
            ' Called from a worker thread, the method runs itself again synchronously on the
            ' form's thread, because controls may only be changed there.
            If InvokeRequired Then
                Invoke(New MethodInvoker(AddressOf Me.AddImgIconList1))
            Else
                Dim sIconPath As String
                sIconPath = Application.StartupPath + "\Img\iFileType.ico"
                iIconIndex = nIndex
                Dim oIcon As Icon
                ' The Icon constructor throws if the file is missing, and nothing here catches it,
                ' so the exception reaches the caller.
                oIcon = New Icon(sIconPath)
                imgIconList.Images.Add(oIcon)
                nIndex += 1
                sIconPath = Application.StartupPath + "\Img\eFileType.ico"
                eIconIndex = nIndex
                oIcon = New Icon(sIconPath)
                imgIconList.Images.Add(oIcon)
            End If
        End Sub

        'Populate File Type to listview 
        Private Sub PopulateRegFileType()
            Dim strFName As String = "QuadaVio.PopulateRegFileType"
            ' Same UI-thread marshalling as in AddImgIconList1.
            If InvokeRequired Then
                Invoke(New MethodInvoker(AddressOf Me.PopulateRegFileType))
            Else
                Try
                    Dim intCount As Integer
                    Dim i As Integer
                    Dim strFileTypeDesc As String
                    Dim lvRegFileType As ListViewItem
                    ' Both views share imgIconList, so the image index given to each item below
                    ' refers to that list.
                    lvFileTypes.SmallImageList = imgIconList
                    lvFileTypes.LargeImageList = imgIconList

                    intCount = 0
                    ' The columns are rebuilt on every call, leaving one "File Type" and one
                    ' "Extension" column.
                    lvFileTypes.Columns.Clear()
                    lvFileTypes.View = View.Details
                    lvFileTypes.Columns.Add("File Type", 300, HorizontalAlignment.Left)
                    lvFileTypes.Columns.Add("Extension", 150, HorizontalAlignment.Left)

                    ' Only entries that start with "." are treated as extensions. An entry whose
                    ' shell description is blank is skipped and does not advance intCount.
                    For i = 0 To arrRegFileType.Length - 1
                        If Strings.Left(arrRegFileType(i), 1) = "." Then
                            strFileTypeDesc = clsFileIcon.GetFileDescription(arrRegFileType(i))
                            If strFileTypeDesc.Trim <> "" Then
                                ' The image index is the number of items added so far. For the
                                ' entries ".txt", "abc" and ".doc", with both descriptions
                                ' non-blank, .txt gets image 0 and .doc gets image 1.
                                lvRegFileType = New ListViewItem(strFileTypeDesc.Trim, intCount)
                                lvRegFileType.SubItems.Add(arrRegFileType(i))
                                lvFileTypes.Items.Add(lvRegFileType)
                                intCount += 1
                            End If
                        End If
                    Next
                    'Populate Auto Select option
                    If bOverlayFileType Then
                        Overlay_AutoSelect_Types()
                        bOverlayFileType = False
                    End If
                    'Check Auto Select
                    SetAutoSelectButtonImage()
                    ' The step panel is refreshed after the list is filled, so the current intStep
                    ' panel shows the new content.
                    ShowPanel()
                Catch ex As Exception
                    ' Any failure is logged with the procedure name and swallowed, so the caller
                    ' always continues.
                    cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " + strFName + " : " + ex.Message)
                End Try
            End If
        End Sub


        '-Open PreBackupset.ini file to load 
        Private Sub Read_Predefined_Set()
            Dim fiFInfo As FileInfo = Nothing
            Dim strPreBPath As String = ""
            Dim IntCount As Integer = 0
            ' The ini file is expected beside the executable. If it is missing, arrPreBackupSet is
            ' left as it was.
            strPreBPath = Application.StartupPath + "\PreBackupset.ini"
            fiFInfo = New FileInfo(strPreBPath)
            If fiFInfo.Exists Then
                Dim srStreamR As New StreamReader(strPreBPath)
                While Not srStreamR.EndOfStream
                    ' The array grows by one element per line read, so each line costs a copy of
                    ' the array. Because IntCount starts at 0, the final size equals the line
                    ' count and entries from an earlier, longer read are dropped. An empty file
                    ' leaves the array unchanged.
                    ReDim Preserve arrPreBackupSet(IntCount)
                    arrPreBackupSet(IntCount) = srStreamR.ReadLine()
                    IntCount += 1
                End While
                srStreamR.Close()
            End If
        End Sub

        '-Populare pre-define backup set use for backup
        Private Sub PopulateFileSet()
            Dim strFName As String = "QuadaVio.PopulateFileSet"
            ' Same UI-thread marshalling as in AddImgIconList1.
            If InvokeRequired Then
                Invoke(New MethodInvoker(AddressOf Me.PopulateFileSet))
            Else
                Try
                    Dim intLength As Integer
                    Dim i As Integer
                    Dim intImgCount As Integer = 0
                    Dim j As Integer = 0
                    Dim strFileExt As String
                    Dim strFileExtList As String
                    Dim istart As Integer
                    Dim intimgListCount As Integer
                    Dim arrFileExt As String()
                    Dim objFileSet As FileSet
                    Dim lvFileSet As ListViewItem
                    Dim itmIcon As Icon

                    intImgCount = 0
                    intimgListCount = 0

                    ' lvFileSet uses ImgIconList2, and each item's image index is intImgCount, the
                    ' number of images added by this call. The two stay aligned only if
                    ' ImgIconList2 starts empty.
                    Me.lvFileSet.SmallImageList = ImgIconList2
                    Me.lvFileSet.LargeImageList = ImgIconList2
                    Me.lvFileSet.Columns.Clear()
                    Me.lvFileSet.View = View.Details
                    Me.lvFileSet.Columns.Add("Backup Set", 250, HorizontalAlignment.Left)

                    ' Each ini line produces exactly one list item, but it can produce several
                    ' FileSet records. Item positions in lvFileSet therefore do not line up with
                    ' positions in arrFileSet.
                    While j < arrPreBackupSet.Length
                        ' A line beginning with "SpecialFolder" names a shell folder.
                        ' Substring(14) skips those 13 letters plus one separator character, so
                        ' "SpecialFolder=Desktop" yields "Desktop".
                        If arrPreBackupSet(j).IndexOf("SpecialFolder") = 0 Then
                            If arrPreBackupSet(j).Substring(14) = "Desktop" Then
                                ImgIconList2.Images.Add(Image.FromFile(Application.StartupPath + "\img\Desktop.ico"))
                                lvFileSet = New ListViewItem(arrPreBackupSet(j).Substring(14), intImgCount)
                                intImgCount += 1
                            ElseIf arrPreBackupSet(j).Substring(14) = "My Documents" Then
                                ImgIconList2.Images.Add(Image.FromFile(Application.StartupPath + "\img\Mydocument.ico"))
                                lvFileSet = New ListViewItem(arrPreBackupSet(j).Substring(14), intImgCount)
                                intImgCount += 1
                            ElseIf arrPreBackupSet(j).Substring(14) = "Favorites" Then
                                ImgIconList2.Images.Add(Image.FromFile(Application.StartupPath + "\img\Favorites.ico"))
                                lvFileSet = New ListViewItem(arrPreBackupSet(j).Substring(14), intImgCount)
                                intImgCount += 1
                            ElseIf arrPreBackupSet(j).Substring(14) = "My Music" Then
                                ImgIconList2.Images.Add(Image.FromFile(Application.StartupPath + "\img\Audio.ico"))
                                lvFileSet = New ListViewItem(arrPreBackupSet(j).Substring(14), intImgCount)
                                intImgCount += 1
                            ElseIf arrPreBackupSet(j).Substring(14) = "System" Then
                                ImgIconList2.Images.Add(Image.FromFile(Application.StartupPath + "\img\Computer.ico"))
                                lvFileSet = New ListViewItem(arrPreBackupSet(j).Substring(14), intImgCount)
                                intImgCount += 1
                            ElseIf arrPreBackupSet(j).Substring(14) = "My Picture" Then
                                ' "My Picture" has no icon file and takes the shell's large icon
                                ' for .jpg. Any name not matched above falls through to
                                ' folder.ico.
                                itmIcon = clsFileIcon.GetDefaultIcon(".jpg", clsFileIcon.IconSize.LargeIcon, "")
                                ImgIconList2.Images.Add(itmIcon)
                                lvFileSet = New ListViewItem(arrPreBackupSet(j).Substring(14), intImgCount)
                                intImgCount += 1
                            Else
                                ImgIconList2.Images.Add(Image.FromFile(Application.StartupPath + "\img\folder.ico"))
                                lvFileSet = New ListViewItem(arrPreBackupSet(j).Substring(14), intImgCount)
                                intImgCount += 1
                            End If
                            ' A special folder becomes a single FileSet whose path comes from
                            ' GetSpecialFolderPath and whose extension is empty. An unknown name
                            ' gets an empty path.
                            objFileSet = New FileSet
                            With objFileSet
                                .FileSetName = arrPreBackupSet(j).Substring(14)
                                .FileSetPath = GetSpecialFolderPath(arrPreBackupSet(j).Substring(14))
                                .FileSetExt = ""
                            End With
                            arrFileSet.Add(objFileSet)
                        Else
                            ' Any other line has the form "Name/ext1,ext2". The name is the text
                            ' before the first slash and the extension list is the text after it.
                            ' With no slash, istart is -1 and Substring(0, -1) throws, so the
                            ' catch ends the loop for the remaining lines.
                            istart = arrPreBackupSet(j).IndexOf("/")
                            strFileExtList = arrPreBackupSet(j).Substring(istart + 1).ToString()

                            ' The first extension is taken up to the first comma. With no comma,
                            ' the whole list is the first extension.
                            strFileExt = strFileExtList.Split(","c)(0)
                            ' The set's icon is the shell's default large icon for its first
                            ' extension.
                            itmIcon = clsFileIcon.GetDefaultIcon(strFileExt, clsFileIcon.IconSize.LargeIcon, "")
                            ImgIconList2.Images.Add(itmIcon)
                            lvFileSet = New ListViewItem(arrPreBackupSet(j).Substring(0, istart), intImgCount)
                            intImgCount += 1
                            arrFileExt = strFileExtList.Split(","c)

                            ' One FileSet is added per extension, all with the same name and the
                            ' path "HKEY_CLASSES_ROOT". "Documents/.doc,.txt" adds two records,
                            ' Documents/.doc and Documents/.txt, under a single list item.
                            ' Extensions are not trimmed, so spaces after commas are kept.
                            For i = 0 To arrFileExt.Length - 1
                                objFileSet = New FileSet
                                With objFileSet
                                    .FileSetName = arrPreBackupSet(j).Substring(0, istart)
                                    .FileSetPath = "HKEY_CLASSES_ROOT"

                                    .FileSetExt = arrFileExt(i).ToString()
                                End With
                                arrFileSet.Add(objFileSet)
                            Next
                        End If
                        ' The item built in whichever branch ran is added here, once per line.
                        Me.lvFileSet.Items.Add(lvFileSet)
                        j += 1
                    End While
                Catch ex As Exception
                    ' A failure is logged and stops further lines, but items already added stay in
                    ' the list.
                    cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " + strFName + " : " + ex.Message)
                End Try
            End If
        End Sub
        ' Get regular special folders path 
        Private Function GetSpecialFolderPath(ByVal sFolder As String) As String
            ' Names are compared exactly and case-sensitively, so the ini must use these strings
            ' verbatim. Any other name returns an empty string.
            Dim sPath As String = ""
            If sFolder = "Application Data" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
            ElseIf sFolder = "Comman Application Data" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            ElseIf sFolder = "Command Program Files" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
            ElseIf sFolder = "Cookies" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.Cookies)
            ElseIf sFolder = "Desktop" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            ElseIf sFolder = "Favorites" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.Favorites)
            ElseIf sFolder = "History" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.History)
            ElseIf sFolder = "Internet Cache" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache)
            ElseIf sFolder = "Local Application Data" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            ElseIf sFolder = "My Documents" Then
                ' "My Documents" maps to the Personal special folder.
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            ElseIf sFolder = "My Music" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.MyMusic)
            ElseIf sFolder = "My Picture" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)
            ElseIf sFolder = "Program Files" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            ElseIf sFolder = "Programs" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.Programs)
            ElseIf sFolder = "Recent" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.Recent)
            ElseIf sFolder = "Send To" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.SendTo)
            ElseIf sFolder = "Start Menu" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu)
            ElseIf sFolder = "Start Up" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.Startup)
            ElseIf sFolder = "System" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.System)
            ElseIf sFolder = "Templates" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.Templates)
            End If
            Return sPath
        End Function

#End Region

#Region " Overlay treenode icon "
        'Change treenode icon which is enable
        Private Sub changeIcon(ByVal currNode As FOVTreeNode, ByVal CheckStatus As Integer)
            Dim strFName As String = "QuadaVio.frmBackupSet.ChangeIcon"
            Dim Rnode As New FileSelection
            Try
                ' Status 1 shows the include overlay, 2 the exclude overlay and 3 removes the
                ' overlay. Any other value leaves the overlay as it is but still recurses below.
                If CheckStatus = 1 Then
                    currNode.OverlayIconIndex = includeIconIndex
                ElseIf CheckStatus = 2 Then
                    currNode.OverlayIconIndex = excludeIconIndex
                ElseIf CheckStatus = 3 Then
                    currNode.OverlayIconIndex = OverlayIcons.None
                End If
                'If node expend, assisgn node to Clsnode.fNode to check child node inlcude or exclude icon

                If currNode.Expanded Then
                    Dim Child As FOVTreeNode = currNode.GetChild(True)
                    If Not IsNothing(Child) Then
                        clsNode.fNode = Child
                        clsNode.cStatus = CheckStatus
                        OverlayIcon()
                    End If
                End If
            Catch ex As Exception
                cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " + strFName + " : " + ex.Message)
            End Try
        End Sub

        'Overlay child node icon depend on currnode icon image
        Private Sub OverlayIcon()
            Dim strFName As String = "QuadaVio.frmBackupSet.OverlayIcon"

            ' The start node is copied into a local at entry. Nested changeIcon calls overwrite
            ' clsNode.fNode, but this walk is not disturbed. They set clsNode.cStatus to the same
            ' status, so the value read on each pass stays consistent.
            Dim currNode As FOVTreeNode = clsNode.fNode
            Try
                If Not currNode Is Nothing Then
                    While Not currNode Is Nothing
                        If Not currNode Is Nothing Then
                            changeIcon(currNode, clsNode.cStatus)
                        End If

                        ' The walk covers the start node and every sibling after it, ending when
                        ' NextSibling returns Nothing.
                        currNode = currNode.NextSibling
                    End While
                End If
            Catch ex As Exception
                cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " + strFName + " : " + ex.Message)
            End Try
        End Sub
#End Region

#Region " Disable/Enable Control "
        'Show backup step panel
        Private Sub ShowPanel()
            If Me.InvokeRequired Then
                Invoke(New MethodInvoker(AddressOf Me.ShowPanel))
            Else
                ' Step 5 is the file-type panel. It shows "2 of 3" and hides all navigation
                ' buttons, so leaving it depends on other handlers. Any intStep other than 1, 2, 3
                ' or 5 leaves the panels unchanged.
                If intStep = 1 Then
                    'first step panel
                    Me.PnlStep1.Visible = True
                    Me.PnlStep2.Visible = False
                    Me.PnlStep3.Visible = False
                    pnlStep5.Visible = False
                    lblStep.Text = clsProperty.strStep + " 1 " + clsProperty.strOf + " 3 "
                    btnBack.Visible = False
                    btnFinish.Visible = False
                    btnNext.Visible = True
                ElseIf intStep = 2 Then
                    'second step panel
                    PnlStep1.Visible = False
                    PnlStep2.Visible = True
                    PnlStep3.Visible = False
                    pnlStep5.Visible = False
                    lblStep.Text = clsProperty.strStep + " 2 " + clsProperty.strOf + " 3 "
                    btnBack.Visible = True
                    btnFinish.Visible = False
                    btnNext.Visible = True
                ElseIf intStep = 3 Then
                    'third stpe panel
                    PnlStep1.Visible = False
                    PnlStep2.Visible = False
                    PnlStep3.Visible = True
                    pnlStep5.Visible = False
                    btnBack.Visible = True
                    btnFinish.Visible = True
                    'disabled finish button if LOCK setting
                    If clsProperty.SchedulerLOCK Then
                        btnFinish.Enabled = False
                    Else
                        btnFinish.Enabled = True
                    End If

                    btnNext.Visible = False
                    lblStep.Text = clsProperty.strStep + " 3 " + clsProperty.strOf + " 3 "
                ElseIf intStep = 5 Then
                    'Backup files type panel
                    PnlStep1.Visible = False
                    PnlStep2.Visible = False
                    PnlStep3.Visible = False
                    pnlStep5.Visible = True
                    btnBack.Visible = False
                    btnFinish.Visible = False
                    btnNext.Visible = False
                    lblStep.Text = clsProperty.strStep + " 2 " + clsProperty.strOf + " 3 "
                End If
            End If
        End Sub

        'Enable/Disable backup schedule option, start time
        Private Sub DisableAll(ByVal IsEnable As Boolean, Optional ByVal flag As Integer = 1)
            ' A failing assignment is skipped and the rest still run.
            On Error Resume Next
            ' Flag 2 toggles only the first-to-fifth week checkboxes. Any other flag also toggles
            ' chkEvery and the seven weekday boxes.
            If flag <> 2 Then
                chkEvery.Enabled = IsEnable
                chkFirst.Enabled = IsEnable
                chkSecond.Enabled = IsEnable
                chkThird.Enabled = IsEnable
                chkFourth.Enabled = IsEnable
                chkFifth.Enabled = IsEnable
                chkSunday.Enabled = IsEnable
                chkMonday.Enabled = IsEnable
                chkTuesday.Enabled = IsEnable
                chkWednesday.Enabled = IsEnable
                chkThursday.Enabled = IsEnable
                chkFriday.Enabled = IsEnable
                chkSaturday.Enabled = IsEnable
            ElseIf flag = 2 Then
                chkFirst.Enabled = IsEnable
                chkSecond.Enabled = IsEnable
                chkThird.Enabled = IsEnable
                chkFourth.Enabled = IsEnable
                chkFifth.Enabled = IsEnable
            End If

        End Sub
        ' Enable week checkbox
        Private Sub enabledays()
            ' Only the weekday boxes are re-enabled. The week-of-month boxes and chkEvery keep
            ' their state.
            On Error Resume Next
            chkSunday.Enabled = True
            chkMonday.Enabled = True
            chkTuesday.Enabled = True
            chkWednesday.Enabled = True
            chkThursday.Enabled = True
            chkFriday.Enabled = True
            chkSaturday.Enabled = True
        End Sub

        'Enalbe finish button
        Private Sub enableFinish()
            ' The Finish button simply mirrors the shared clsBackup.bFinish flag.
            If clsBackup.bFinish Then
                btnFinish.Enabled = True
            Else
                btnFinish.Enabled = False
            End If
        End Sub
#End Region

#Region " Clear Registration Key Form "
        'clear registration key form
        Private Sub ClearForms()
            Dim strFName As String = "QuadaVio.ClearForms"
            ' Any failing statement is logged by the handler at ER and execution resumes at the
            ' next statement, so one failure does not stop the rest of the reset.
            On Error GoTo ER
            ClearLVFileTypes()
            ClearLVUserTypes()
            ClearAutoSelect()
            ClearLVFileSet()
            'clear backup now clear folderview control check
            folderView.Refresh()
            folderView.RefreshView()
            ' The tree selection returns to the first node before every check is cleared.
            folderView.SelectedNode = folderView.GetFirstNode()
            UncheckAll(False)
            txtUserName.Text = ""
            txtPassword.Text = ""
            dtpStartDate.Text = FormatDateTime(Today, DateFormat.ShortDate)
            ' KeepLatestVersionOnline is stored as -1 for on, the numeric value of True in VB, and
            ' 0 for off.
            If clsAdvanceSetup.KeepOnline Then
                ScheduleOptions.KeepLatestVersionOnline = -1
            Else
                ScheduleOptions.KeepLatestVersionOnline = 0
            End If

            ScheduleOptions.PurgeMethod = clsAdvanceSetup.PurgeMethod
            ScheduleOptions.PurgeDays = clsAdvanceSetup.PurgeDays
            ScheduleOptions.NumberOfBackupSetsToKeepOnline = clsAdvanceSetup.PurgeSets
            ScheduleOptions.PurgeIfDeleted = 0
            ScheduleOptions.FileSelection = 0
            ScheduleOptions.LogoffOrShutDown = 0
            ' The remaining schedule options get fixed values: compression level 6, no session
            ' quota, PowerOptions "000". Only the purge settings come from clsAdvanceSetup.
            ScheduleOptions.CompressionLevel = 6
            ScheduleOptions.SessionQuota = 0

            ScheduleOptions.PowerOptions = "000"

            'check autoselect checkbox
            If clsAdvanceSetup.AutoSelect Then
                chkAutoSelect.Enabled = True
                chkAutoSelect.Checked = True
                btnAutoSelect.Enabled = True
            Else
                chkAutoSelect.Checked = False
                btnAutoSelect.Enabled = False
            End If
            'check backup type radio button 
            If clsAdvanceSetup.BUType = 1 Then
                rbIncremental.Checked = True
            ElseIf clsAdvanceSetup.BUType = 2 Then
                rbDifferential.Checked = True
            ElseIf clsAdvanceSetup.BUType = 3 Then
                rbFull.Checked = True
            ElseIf clsAdvanceSetup.BUType = 4 Then
                rbBitbackup.Checked = True
            Else
                rbFull.Checked = True
            End If

            'check start time 
            If clsAdvanceSetup.StartTime <> "" Then
                ddlStartTime.Text = clsAdvanceSetup.StartTime
            Else
                ddlStartTime.Text = "12:00"
            End If
            'check schedule frequency
            If clsAdvanceSetup.Frequency = 1 Then
                rbDaily.Checked = True
            ElseIf clsAdvanceSetup.Frequency = 2 Then
                rbWeekly.Checked = True
            ElseIf clsAdvanceSetup.Frequency = 3 Then
                rbMonthly.Checked = True
            ElseIf clsAdvanceSetup.Frequency = 4 Then
                rbOnceOnly.Checked = True
            ElseIf clsAdvanceSetup.Frequency = 5 Then
                rbOnDemand.Checked = True
            Else
                rbDaily.Checked = True
            End If
            'check attemp window
            If clsAdvanceSetup.Window <> "" Then
                If clsAdvanceSetup.Window = "0" Then
                    ddlAttemptWindow.SelectedItem = "Unlimited"
                Else
                    ddlAttemptWindow.SelectedItem = clsAdvanceSetup.Window + " Hour"
                End If
            Else
                ddlAttemptWindow.Text = "6 Hour"
            End If

            gbWinAccount.Enabled = True
            ' The flag is cleared before enableFinish so that Finish ends up disabled.
            clsBackup.bFinish = False
            enableFinish()

            'Empty backup include and exclude file type 
            Me.lblFTypeIncluded.Text = ""
            Me.lblFTypeExcluded.Text = ""

            chkSystem.Checked = False
            lblPassword.ForeColor = Color.Red
            ' Exit Sub keeps normal execution from falling into the error handler below.
            Exit Sub
ER:
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " + strFName + " : " + Err.Description)
            Resume Next
        End Sub


        'clear backup set check when backup now 
        Private Sub ClearLVFileSet()
            Dim lv As ListViewItem
            ' Every item in the backup-set list is unchecked.
            For Each lv In Me.lvFileSet.Items
                If lv.Checked Then
                    lv.Checked = False
                End If
            Next
        End Sub

#End Region

#Region " Select Backup Sources "
        ' Select backup source decide icon fordering and then selectin in folder view control
        Private Sub SelectBackupSource(ByVal fPath As String, ByVal bStatus As Integer)
            Dim strFName As String = "QuadaVio.frmBackupSet.SelectBackupSource"

            Dim FSelection As New FileSelection
            Dim currNode As FOVTreeNode   'Current node

            Try
                Me.Cursor = Cursors.WaitCursor
                'Expand my computer node
                folderView.GetFirstNode.Selected = True
                currNode = folderView.SelectedNode

                'select drag files path
                folderView.SelectNode(fPath, True)
                currNode = folderView.SelectedNode

                changeIcon(currNode, bStatus)

                ' The FInfo field is overwritten here. Its FullName gives the stored path in
                ' normalised form.
                FInfo = New DirectoryInfo(fPath)

                With FSelection
                    .FilePath = FInfo.FullName
                    .IEStatus = bStatus
                End With
                'get index of array for update
                Dim idx As Integer = getArrayIndex(FSelection, arrSelectedFilePath)
                If idx >= 0 Then
                    arrSelectedFilePath.RemoveAt(idx)
                End If
                arrSelectedFilePath.Add(FSelection)

                ' Include and exclude both bold the node and all its ancestors. Any other status
                ' unbolds the node, and boldParent stops at the first ancestor that still holds
                ' another active selection.
                If bStatus = 1 Or bStatus = 2 Then 'include , exclude
                    currNode.Bold = True
                    boldParent(currNode, True, True) 'call recursive boldparent
                Else
                    currNode.Bold = False
                    boldParent(currNode, False, True) 'call recursive boldparent
                End If
                Me.Cursor = Cursors.Default 'Back to normal cursor
            Catch ex As Exception
                cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " + strFName + " : " + ex.Message)
            End Try
        End Sub

        ' Global function for bold parent node recursively
        Private Sub boldParent(ByVal currNode As FOVTreeNode, ByVal bBold As Boolean, Optional ByVal bSource As Boolean = False)
            Dim SelFile As New FileSelection
            Dim Pnode As FOVTreeNode    'Current node 
            Dim strTempPath As String
            Dim strFName As String = ""
            Try
                ' The walk climbs one parent per call. It stops at a node with no parent or at a
                ' parent named "My Computer", so that node is never bolded.
                If Not IsNothing(currNode.Parent) Then
                    'no operation needed if parent node is desktop
                    If currNode.Parent.DisplayName <> "My Computer" Then

                        strTempPath = currNode.Parent.Path.ToString()
                        'check that is there any other included item in parent node
                        If bBold = False Then
                            For Each SelFile In arrSelectedFilePath
                                If InStr(SelFile.FilePath, strTempPath, CompareMethod.Text) Then
                                    If SelFile.IEStatus <> 3 Then
                                        Exit Sub
                                    End If
                                End If
                            Next
                        End If

                        ' The parent takes the requested state, and the recursion then repeats the
                        ' same check one level higher.
                        currNode.Parent.Bold = bBold 'Depend on calling function
                        Pnode = currNode.Parent
                        boldParent(Pnode, bBold, bSource) 'call recursive boldparent function
                    End If
                End If
            Catch ex As Exception
                cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " + strFName + " : " + ex.Message)
            End Try
        End Sub
#End Region

#Region " Auto Select File Type "
        ''' <summary>
        ''' Re-enables the auto-select add and delete buttons.
        ''' </summary>
        Private Sub btnEnableAutoSelect()
            btnAutoAdd.Enabled = True
            btnAutoDelete.Enabled = True
        End Sub
        'Clear auto select
        Private Sub ClearAutoSelect()
            ' Clears the user-type fields, disables their group box and re-enables the add and
            ' delete buttons.
            txtTypeName.Text = ""
            txtTypeExt.Text = ""
            gbUType.Enabled = False
            btnEnableAutoSelect()
        End Sub

#End Region

#End Region
    End Class

End Namespace
