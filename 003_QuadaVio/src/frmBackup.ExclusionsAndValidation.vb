' Code behind the backup form for file selection, exclusion storage and schedule validation.
' SetArchiveFlag recurses through a folder tree to set file attributes. ClearFileSet and
' ClearSelection clear entries from the shared arrFileSet, lvFileSet, arrSelectedFilePath and
' dtClearedItems. SaveBackupExclusions writes wildcard exclusions into the BackupSet table, using
' ADODB against backup.mdb for some and RDAL for others. The folder tree is restricted to drive
' nodes, small linear-search helpers query ArrayLists, and the weekly and monthly checkbox groups
' are validated and recoloured red or black. Most methods log failures through cLog.WriteLog
' instead of throwing.
Imports System.Data.SqlClient

Imports Microsoft.Win32.Registry
Imports System.Management
Imports System.Runtime.InteropServices

Imports System.IO

Imports RBackupDAL
Imports CalbeZo

Imports Microsoft.Win32
Imports QuadaVio.QuadaVio


Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form


#Region "Folder Functions"
    ''' <summary>
    ''' File.SetAttributes replaces the whole attribute set instead of adding to it, so flags such
    ''' as ReadOnly or Hidden are lost on each item touched. It returns True or throws; it never
    ''' returns False.
    ''' </summary>
    Private Function SetArchiveFlag(ByVal DirPath As String, ByVal SetArchive As Boolean) As Boolean
        If SetArchive = True Then
            File.SetAttributes(DirPath, IO.FileAttributes.Archive)
        Else
            File.SetAttributes(DirPath, IO.FileAttributes.Normal)
        End If

        Dim objDir As New DirectoryInfo(DirPath)
        Dim objFile As FileInfo
        Dim arrFiles() As FileInfo
        Dim arrDir() As DirectoryInfo
        Dim objChildDir As DirectoryInfo

        arrFiles = objDir.GetFiles("*.*")
        arrDir = objDir.GetDirectories("*.*")

        ' Each file has its own Try, so one locked or denied file is logged and the loop continues
        ' with the rest.
        For Each objFile In arrFiles
            Try
                If SetArchive = True Then
                    File.SetAttributes(objFile.FullName, IO.FileAttributes.Archive)
                Else
                    File.SetAttributes(objFile.FullName, IO.FileAttributes.Normal)
                End If

            Catch ex As Exception
                cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & "SetArchiveFlag" & " : " & ex.Message)
            End Try
        Next
        ' Recursion is depth-first. A subtree that throws, from its own SetAttributes or GetFiles,
        ' is logged and skipped while its siblings are still processed.
        For Each objChildDir In arrDir
            Try
                SetArchiveFlag(objChildDir.FullName, SetArchive)
            Catch ex As Exception
                cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & "SetArchiveFlag" & " : " & ex.Message)
            End Try
        Next

        Return True
    End Function

    ''' <summary>
    ''' Unchecks every lvFileSet row whose text equals the name of any file set whose path contains
    ''' strPath. A name that appears several times in arrFileSet can uncheck the same row more than
    ''' once, which has no further effect.
    ''' </summary>
    Private Sub ClearFileSet(ByVal strPath As String)
        Dim sProcName As String = "QuadaVio.ClearFileSet"
        Dim objFileSet As New QuadaVio.FileSet
        Dim i As Integer = -1
        Dim lvItem As ListViewItem
        Dim fname As String
        Try
            For Each objFileSet In arrFileSet
                ' Sets whose path is exactly "HKEY_CLASSES_ROOT" are never unchecked by this
                ' method.
                If objFileSet.FileSetPath = "HKEY_CLASSES_ROOT" Then Continue For
                ' InStr(haystack, needle) returns a 1-based position or 0, and any nonzero value
                ' counts as True. For example, strPath "C:\Data" matches FileSetPath
                ' "C:\Data\Docs" because InStr returns 1, and a match anywhere in the string also
                ' counts.
                If InStr(objFileSet.FileSetPath, strPath) Then
                    fname = objFileSet.FileSetName
                    ' The comparison uses the item's Text, its first column, and every row with
                    ' that text is unchecked.
                    For Each lvItem In lvFileSet.Items

                        If lvItem.Text = fname Then
                            lvItem.Checked = False
                        End If
                    Next

                End If
            Next

        Catch ex As Exception
            cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sProcName & " : " & ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' With "My Computer", every selection is recorded in dtClearedItems and IEStatus is left
    ''' unchanged. With any other path, only selections whose FilePath contains FilePath are
    ''' recorded and set to IEStatus 3.
    ''' </summary>
    Public Sub ClearSelection(ByVal FilePath As String)
        Dim sProcName As String = "QuadaVio.ClearSelection"
        Dim objSelectedFile As New RBackupDAL.FileSelection
        Dim i As Integer = -1
        Dim s_fpath As String
        Dim dr As DataRow
        Try
            For Each objSelectedFile In arrSelectedFilePath
                If FilePath = "My Computer" Then
                    s_fpath = String.Empty
                    ' A non-empty FileExt marks a file entry, whose full path is the folder joined
                    ' to FileName by modClient.AppendBS. A folder entry uses FilePath alone.
                    If objSelectedFile.FileExt <> "" Then
                        s_fpath = modClient.AppendBS(objSelectedFile.FilePath) & objSelectedFile.FileName
                    Else
                        s_fpath = objSelectedFile.FilePath
                    End If

                    dr = dtClearedItems.NewRow
                    dr(0) = s_fpath
                    ' The row that is added is built from this object array, so column 0 of
                    ' dtClearedItems holds the full path.
                    dtClearedItems.Rows.Add(New Object() {s_fpath})


                Else
                    i += 1
                    ' The same substring test as in ClearFileSet applies, so "C:\Docs" also
                    ' matches selections under "C:\Docs2".
                    If InStr(objSelectedFile.FilePath, FilePath) Then
                        objSelectedFile.IEStatus = 3
                        s_fpath = String.Empty
                        If objSelectedFile.FileExt <> "" Then
                            s_fpath = modClient.AppendBS(objSelectedFile.FilePath) & objSelectedFile.FileName
                        Else
                            s_fpath = objSelectedFile.FilePath
                        End If

                        dr = dtClearedItems.NewRow
                        dr(0) = s_fpath
                        dtClearedItems.Rows.Add(New Object() {s_fpath})

                    End If
                End If

            Next

        Catch ex As Exception
            cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sProcName & " : " & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Appends rows for this backup set with FilePath 'WILDCARDS', Type 2, Status 1, Permanent 'N'
    ''' and Temp_Status 0. Existing rows are not removed, so each call adds another copy. Any
    ''' exception stops the remaining work, but rows already written are kept.
    ''' </summary>
    Public Sub SaveBackupExclusions(ByVal BackupSetID As Integer)

        Dim sSQL As String = ""
        Dim mdbPath As String
        Dim dr As IDataReader = Nothing
        Dim i As Integer = 0
        Dim Iret As Integer = 0
        Dim cProp As New Collection

        Dim MS_Cnn As New ADODB.Connection
        Dim MS_rsTemp As ADODB.Recordset
        Dim FileArray() As String
        Dim Counter As Long

        Try

            If clsAdvanceSetup.WildCardFileExclusions <> "" Then
                ' Split produces one element per segment, including empty ones. For example,
                ' "*.tmp;*.bak;" gives three elements, the last empty, so three rows are added and
                ' one has an empty FileName.
                FileArray = Split(clsAdvanceSetup.WildCardFileExclusions, ";")

                mdbPath = modClient.AppendBS(clsProperty.AppFolder) & "backup.mdb"
                MS_Cnn = New ADODB.Connection
                ' Opens backup.mdb in the application folder through the Jet 4.0 OLE DB provider.
                MS_Cnn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;Data Source=" & mdbPath
                MS_Cnn.Open()

                MS_rsTemp = New ADODB.Recordset
                MS_rsTemp.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
                MS_rsTemp.LockType = ADODB.LockTypeEnum.adLockOptimistic

                sSQL = "SELECT * FROM BackupSet WHERE SetNameID = " & BackupSetID & " AND FilePath = 'WILDCARDS'"
                ' The dynamic, optimistic recordset is opened on the existing wildcard rows only
                ' so that AddNew has an updatable cursor on the BackupSet table.
                MS_rsTemp.Open(sSQL, MS_Cnn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

                ' UBound of a Split result from a non-empty string is at least 0, so the loop runs
                ' at least once.
                For Counter = 0 To UBound(FileArray)
                    MS_rsTemp.AddNew()
                    MS_rsTemp.Fields("SetNameID").Value = BackupSetID
                    MS_rsTemp.Fields("FilePath").Value = "WILDCARDS"
                    MS_rsTemp.Fields("FileName").Value = FileArray(Counter)
                    MS_rsTemp.Fields("FileExt").Value = ""
                    MS_rsTemp.Fields("Type").Value = 2
                    MS_rsTemp.Fields("Status").Value = 1
                    MS_rsTemp.Fields("Permanent").Value = "N"
                    MS_rsTemp.Fields("Temp_Status").Value = 0
                    MS_rsTemp.Update()

                Next

                ' Errors while closing are deliberately ignored so that the folder and virtual
                ' sections still run.
                Try
                    MS_rsTemp.Close()
                    MS_rsTemp = Nothing
                    MS_Cnn.Close()
                    MS_Cnn = Nothing
                Catch
                End Try

            End If

            ' Folder patterns are stored with the same column values as file patterns, and only
            ' FileName differs.
            If clsAdvanceSetup.WildCardFolderExclusions <> "" Then
                FileArray = Split(clsAdvanceSetup.WildCardFolderExclusions, ";")

                mdbPath = modClient.AppendBS(clsProperty.AppFolder) & "backup.mdb"
                MS_Cnn = New ADODB.Connection
                MS_Cnn.ConnectionString = "Provider=Microsoft.Jet.OLEDB.4.0;Persist Security Info=False;Data Source=" & mdbPath
                MS_Cnn.Open()

                MS_rsTemp = New ADODB.Recordset
                MS_rsTemp.CursorType = ADODB.CursorTypeEnum.adOpenDynamic
                MS_rsTemp.LockType = ADODB.LockTypeEnum.adLockOptimistic

                sSQL = "SELECT * FROM BackupSet WHERE SetNameID = " & BackupSetID & " AND FilePath = 'WILDCARDS'"
                MS_rsTemp.Open(sSQL, MS_Cnn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

                For Counter = 0 To UBound(FileArray)
                    MS_rsTemp.AddNew()
                    MS_rsTemp.Fields("SetNameID").Value = BackupSetID
                    MS_rsTemp.Fields("FilePath").Value = "WILDCARDS"
                    MS_rsTemp.Fields("FileName").Value = FileArray(Counter)
                    MS_rsTemp.Fields("FileExt").Value = ""
                    MS_rsTemp.Fields("Type").Value = 2
                    MS_rsTemp.Fields("Status").Value = 1
                    MS_rsTemp.Fields("Permanent").Value = "N"
                    MS_rsTemp.Fields("Temp_Status").Value = 0
                    MS_rsTemp.Update()

                Next

                Try
                    MS_rsTemp.Close()
                    MS_rsTemp = Nothing
                    MS_Cnn.Close()
                    MS_Cnn = Nothing
                Catch
                End Try

            End If

            ' VirtualExclusionsIndex is read as a row of flag characters. Positions 0 to 6 map in
            ' order to %Windows%, %Temporary%, %Temporary Internet Files%, %System%, %Cookies%,
            ' %History% and %Application Data%. For example, "1010000" inserts only %Windows% and
            ' %Temporary Internet Files%.
            If clsAdvanceSetup.WildCardVirtualExclusions <> "" Then

                ' The one-character string is compared with the number 1 through VB's implicit
                ' conversion, so only the character "1" matches. A string shorter than the
                ' position tested throws, which the outer Catch logs, and the inserts after it are
                ' skipped.
                If clsAdvanceSetup.VirtualExclusionsIndex.Substring(0, 1) = 1 Then

                    ' These rows go through RDAL.InsertCommand instead of ADODB and leave FileExt
                    ' out of the column list.
                    sSQL = "Insert Into Backupset (SetNameID, FilePath,FileName,Type,Status,Permanent, Temp_Status) " & _
                        " Values (" & BackupSetID & ",'WILDCARDS','%Windows%',2,1,'N',0)"
                    Iret = RDAL.InsertCommand(sSQL)

                End If

                If clsAdvanceSetup.VirtualExclusionsIndex.Substring(1, 1) = 1 Then

                    sSQL = "Insert Into Backupset (SetNameID, FilePath,FileName,Type,Status,Permanent, Temp_Status) " & _
                        " Values (" & BackupSetID & ",'WILDCARDS','%Temporary%',2,1,'N',0)"
                    Iret = RDAL.InsertCommand(sSQL)

                End If

                If clsAdvanceSetup.VirtualExclusionsIndex.Substring(2, 1) = 1 Then

                    sSQL = "Insert Into Backupset (SetNameID, FilePath,FileName,Type,Status,Permanent, Temp_Status) " & _
                        " Values (" & BackupSetID & ",'WILDCARDS','%Temporary Internet Files%',2,1,'N',0)"
                    Iret = RDAL.InsertCommand(sSQL)

                End If

                If clsAdvanceSetup.VirtualExclusionsIndex.Substring(3, 1) = 1 Then

                    sSQL = "Insert Into Backupset (SetNameID, FilePath,FileName,Type,Status,Permanent, Temp_Status) " & _
                        " Values (" & BackupSetID & ",'WILDCARDS','%System%',2,1,'N',0)"
                    Iret = RDAL.InsertCommand(sSQL)

                End If

                If clsAdvanceSetup.VirtualExclusionsIndex.Substring(4, 1) = 1 Then

                    sSQL = "Insert Into Backupset (SetNameID, FilePath,FileName,Type,Status,Permanent, Temp_Status) " & _
                        " Values (" & BackupSetID & ",'WILDCARDS','%Cookies%',2,1,'N',0)"
                    Iret = RDAL.InsertCommand(sSQL)

                End If

                If clsAdvanceSetup.VirtualExclusionsIndex.Substring(5, 1) = 1 Then

                    sSQL = "Insert Into Backupset (SetNameID, FilePath,FileName,Type,Status,Permanent, Temp_Status) " & _
                        " Values (" & BackupSetID & ",'WILDCARDS','%History%',2,1,'N',0)"
                    Iret = RDAL.InsertCommand(sSQL)

                End If

                If clsAdvanceSetup.VirtualExclusionsIndex.Substring(6, 1) = 1 Then

                    sSQL = "Insert Into Backupset (SetNameID, FilePath,FileName,Type,Status,Permanent, Temp_Status) " & _
                        " Values (" & BackupSetID & ",'WILDCARDS','%Application Data%',2,1,'N',0)"
                    Iret = RDAL.InsertCommand(sSQL)

                End If

            End If

        Catch ex As Exception
            cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & "SaveBackupExclusions" & " : " & ex.Message)
        End Try
    End Sub

    Private Sub CustomizeFolderViewDrive()

        Try

            ' Calls from a worker thread are re-sent to the UI thread, and the worker call then
            ' returns at once.
            If Me.InvokeRequired Then
                Me.Invoke(New MethodInvoker(AddressOf CustomizeFolderViewDrive))
                Exit Sub
            End If

            ' ONLY ALLOW WINDOWS SHELL NAMESPACE DRIVES AS CHILDREN TO "MY COMPUTER" IN THE DIRECTORY TREE:
            Me.folderView.SetSpecialFolderAsRoot(LogicNP.FolderViewControl.SpecialFolders.Drives)
            ' The ID of the tree's first node is stored in clsBackup.RootNode before any child is
            ' removed.
            clsBackup.RootNode = folderView.GetFirstNode.ID

            '  SELECT THE FIRST DRIVE NODE SO THAT FOLDERVIEW WILL POPULATE WITH ITS FIRST SET OF CHILDREN:
            Me.folderView.SelectNode(Me.folderView.GetFirstNode.Path, True)

            ' LOOP THROUGH THE SELECTED NODE'S CHILD NODES:
            Dim nod As LogicNP.FolderViewControl.FOVTreeNode = Me.folderView.SelectedNode.GetChild(True)
            Dim strFolderPath As String
            Dim drvInfo As System.IO.DriveInfo


            ' Walks the drive node's children. Paths of length 3, such as "C:\", are drive roots.
            ' A root of type NoRootDirectory is removed, and any other root is added to
            ' ChildNodePath.
            Do While Not nod Is Nothing

                '  CHECK FOR DRIVE'S PATH & ONLY ALLOW SUBSEQUENT ACTION IF TRUE:
                strFolderPath = nod.Path
                If strFolderPath.Length = 3 Then
                    'If the drive has no root directory, remove it from the tree
                    drvInfo = New System.IO.DriveInfo(strFolderPath)
                    If drvInfo.DriveType = IO.DriveType.NoRootDirectory Then
                        ' The next sibling is fetched before the node is removed so that the walk
                        ' never continues from a node that is no longer in the tree.
                        nod = nod.NextSibling
                        RemoveNodeFromFolderview(drvInfo.Name)
                    Else
                        ChildNodePath.Add(strFolderPath)
                        nod = nod.NextSibling
                    End If
                Else

                    ' Non-drive children are deleted unless they are custom nodes, which stay in
                    ' the tree.
                    If nod.IsCustom = False Then
                        Dim tempNode As LogicNP.FolderViewControl.FOVTreeNode = nod
                        nod = nod.NextSibling
                        tempNode.Delete()
                    Else
                        nod = nod.NextSibling
                    End If
                End If

            Loop

        Catch ex As Exception
            ' Errors are logged only when DLog is "True" or "DEV-SI" and are silent otherwise.
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                Call cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "DEV-LOG : Error in CustomizeFolderViewDrive() method :: " & ex.Message)
            End If
        End Try


    End Sub
    ''' <summary>
    ''' Finds the zero-based position of the first entry whose FilePath equals clsFile.FilePath,
    ''' comparing no other field. It returns -1 when nothing matches. If an exception occurs, it
    ''' logs the error and the function ends without Return, which yields the Integer default of 0.
    ''' </summary>
    Public Function getArrayIndex(ByVal clsFile As RBackupDAL.FileSelection, ByVal arrList As ArrayList) As Integer
        Dim sProcName As String = "QuadaVio.getArrayIndex"
        Dim objSearchFile As New RBackupDAL.FileSelection
        Dim index As Integer = -1
        Dim result As Integer = -1
        Try
            For Each objSearchFile In arrList
                index += 1
                If objSearchFile.FilePath = clsFile.FilePath Then
                    result = index
                    Exit For
                End If
            Next

            Return result
        Catch ex As Exception
            cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sProcName & " : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the IEStatus of the first entry whose path matches, or 0 when no entry matches. A
    ''' match whose IEStatus is -1 is also reported as 0. On an exception the result is 0.
    ''' </summary>
    Public Function getFileSelectionStatus(ByVal fpath As String, ByVal arrList As ArrayList) As Integer
        Dim sProcName As String = "QuadaVio.getFileSelectionStatus"
        Dim objFile As New RBackupDAL.FileSelection
        Dim index As Integer = -1
        Dim result As Integer = -1
        Try
            For Each objFile In arrList
                index += 1
                If objFile.FilePath = fpath Then

                    result = objFile.IEStatus
                    Exit For
                End If
            Next
            If result = -1 Then
                Return 0

            Else
                Return result
            End If

        Catch ex As Exception
            cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sProcName & " : " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as getArrayIndex but matches on FileTypeExt. It returns -1 when nothing
    ''' matches and 0 after a logged exception.
    ''' </summary>
    Public Function getTypeIndex(ByVal clsFType As clsFileTypes, ByVal arrList As ArrayList) As Integer
        Dim sProcName As String = "QuadaVio.getTypeIndex"
        Dim objTypeFile As New clsFileTypes
        Dim index As Integer = -1
        Dim result As Integer = -1
        Try
            For Each objTypeFile In arrList
                index += 1
                If objTypeFile.FileTypeExt = clsFType.FileTypeExt Then
                    result = index
                    Exit For
                End If
            Next
            Return result
        Catch ex As Exception
            cLog.WriteLog(System.DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " & sProcName & " : " & ex.Message)
        End Try
    End Function


#End Region


    ''' <summary>
    ''' Despite the name, every one of the thirteen schedule boxes is set to bChecked, so passing
    ''' True checks them all. On Error Resume Next lets the remaining assignments run if one fails.
    ''' </summary>
    Private Sub UncheckAll(ByVal bChecked As Boolean)
        On Error Resume Next
        Me.chkEvery.Checked = bChecked
        Me.chkFirst.Checked = bChecked
        Me.chkSecond.Checked = bChecked
        Me.chkThird.Checked = bChecked
        Me.chkFourth.Checked = bChecked
        Me.chkFifth.Checked = bChecked
        Me.chkSunday.Checked = bChecked
        Me.chkMonday.Checked = bChecked
        Me.chkTuesday.Checked = bChecked
        Me.chkWednesday.Checked = bChecked
        Me.chkThursday.Checked = bChecked
        Me.chkFriday.Checked = bChecked
        Me.chkSaturday.Checked = bChecked
    End Sub

    ''' <summary>
    ''' Weekly requires at least one weekday, and monthly requires at least one week-of-month box
    ''' and at least one weekday. Each empty group is painted red. When neither option is selected,
    ''' the function ends without Return and yields False.
    ''' </summary>
    Private Function ValidateOK() As Boolean
        On Error Resume Next
        Dim bValid As Boolean = False
        If Me.rbWeekly.Checked = True Then
            If Me.chkSunday.Checked = True Or Me.chkMonday.Checked = True Or Me.chkTuesday.Checked = True _
                Or Me.chkWednesday.Checked = True Or Me.chkThursday.Checked = True Or Me.chkFriday.Checked = True _
                Or Me.chkSaturday.Checked = True Then
                bValid = True
                Me.IsNormal(False)
            Else

                Me.chkSunday.ForeColor = Color.Red
                Me.chkMonday.ForeColor = Color.Red
                Me.chkTuesday.ForeColor = Color.Red
                Me.chkWednesday.ForeColor = Color.Red
                Me.chkThursday.ForeColor = Color.Red
                Me.chkFriday.ForeColor = Color.Red
                Me.chkSaturday.ForeColor = Color.Red
                bValid = False
            End If
            Return bValid
        ElseIf Me.rbMonthly.Checked = True Then
            If Me.chkFirst.Checked = True Or Me.chkSecond.Checked = True Or Me.chkThird.Checked = True _
                Or Me.chkFourth.Checked = True Or Me.chkFifth.Checked Then
                bValid = True
                ' IsNormal(True) resets both groups to black before the weekday test. For example,
                ' a monthly schedule with only chkSecond checked first turns everything black,
                ' then turns the weekdays red and returns False.
                Me.IsNormal(True)
            Else

                Me.chkFirst.ForeColor = Color.Red
                Me.chkSecond.ForeColor = Color.Red
                Me.chkThird.ForeColor = Color.Red
                Me.chkFourth.ForeColor = Color.Red
                Me.chkFifth.ForeColor = Color.Red
                bValid = False
            End If
            If Me.chkSunday.Checked = True Or Me.chkMonday.Checked = True Or Me.chkTuesday.Checked = True _
               Or Me.chkWednesday.Checked = True Or Me.chkThursday.Checked = True Or Me.chkFriday.Checked = True _
               Or Me.chkSaturday.Checked = True Then
                Me.IsNormal(False)
            Else

                Me.chkSunday.ForeColor = Color.Red
                Me.chkMonday.ForeColor = Color.Red
                Me.chkTuesday.ForeColor = Color.Red
                Me.chkWednesday.ForeColor = Color.Red
                Me.chkThursday.ForeColor = Color.Red
                Me.chkFriday.ForeColor = Color.Red
                Me.chkSaturday.ForeColor = Color.Red
                bValid = False
            End If
            Return bValid
        Else

        End If
    End Function

    ''' <summary>
    ''' Applies the same schedule rules as ValidateOK without changing any colours, and also
    ''' requires a user name and password when chkSystem is unchecked. A schedule with neither
    ''' weekly nor monthly selected passes the day checks.
    ''' </summary>
    Private Function validateForms() As Boolean
        Dim retVal As Boolean = True
        If Me.chkSystem.Checked = False Then

            ' TextLength is converted to a string by Trim and compared with 0, so only an empty
            ' box fails. A password made only of spaces has a nonzero length and passes.
            If Trim(Me.txtUserName.TextLength) = 0 Then
                retVal = False
            End If
            If Trim(Me.txtPassword.TextLength) = 0 Then
                retVal = False
            End If
        End If
        If Me.rbWeekly.Checked = True Or Me.rbMonthly.Checked = True Then
            If Me.rbWeekly.Checked = True Then
                If Me.chkSunday.Checked = False And Me.chkMonday.Checked = False And Me.chkTuesday.Checked = False _
                    And Me.chkWednesday.Checked = False And Me.chkThursday.Checked = False And Me.chkFriday.Checked = False _
                    And Me.chkSaturday.Checked = False Then
                    retVal = False
                End If
            ElseIf Me.rbMonthly.Checked = True Then
                If Me.chkFirst.Checked = False And Me.chkSecond.Checked = False And Me.chkThird.Checked = False _
                    And Me.chkFourth.Checked = False And Me.chkFifth.Checked = False Then
                    retVal = False
                End If
                If Me.chkSunday.Checked = False And Me.chkMonday.Checked = False And Me.chkTuesday.Checked = False _
                   And Me.chkWednesday.Checked = False And Me.chkThursday.Checked = False And Me.chkFriday.Checked = False _
                   And Me.chkSaturday.Checked = False Then
                    retVal = False

                End If

            End If
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Weekday colours are always reset; the week-of-month boxes only when bResetWeeks is True.
    ''' </summary>
    Private Sub IsNormal(ByVal bResetWeeks As Boolean)
        Me.chkSunday.ForeColor = Color.Black
        Me.chkMonday.ForeColor = Color.Black
        Me.chkTuesday.ForeColor = Color.Black
        Me.chkWednesday.ForeColor = Color.Black
        Me.chkThursday.ForeColor = Color.Black
        Me.chkFriday.ForeColor = Color.Black
        Me.chkSaturday.ForeColor = Color.Black
        If bResetWeeks = True Then
            Me.chkFirst.ForeColor = Color.Black
            Me.chkSecond.ForeColor = Color.Black
            Me.chkThird.ForeColor = Color.Black
            Me.chkFourth.ForeColor = Color.Black
            Me.chkFifth.ForeColor = Color.Black
        End If
    End Sub

    ''' <summary>
    ''' Resets only the week-of-month boxes, which is the part IsNormal(False) leaves unchanged.
    ''' </summary>
    Private Sub ChangeNormal()
        Me.chkFirst.ForeColor = Color.Black
        Me.chkSecond.ForeColor = Color.Black
        Me.chkThird.ForeColor = Color.Black
        Me.chkFourth.ForeColor = Color.Black
        Me.chkFifth.ForeColor = Color.Black
    End Sub

    ''' <summary>
    ''' Matches on the second column, SubItems(1), not on Text. An item with fewer than two subitems
    ''' throws. When nothing matches, the function ends without Return and yields 0, the same value
    ''' as a match on the first row.
    ''' </summary>
    Private Function GetLVItemIndex(ByVal strTexttoSearch As String, ByVal LView As ListView) As Integer
        For Each objItem As ListViewItem In LView.Items
            If objItem.SubItems(1).Text = strTexttoSearch Then
                Return objItem.Index
            End If
        Next
    End Function

    ''' <summary>
    ''' Filters a typed character code against a length limit. The ASCII codes 8 (backspace), 13
    ''' (carriage return), 46 ('.') and 32 (space) always pass unchanged. Any other code returns 0
    ''' when clen &gt; totlen, otherwise lowercase a–z (97–122) is shifted down by 32 to uppercase.
    ''' For example, c=98, clen=3, totlen=8 gives 66 ('B'), and with clen=9 it gives 0. When clen
    ''' equals totlen, the character still passes.
    ''' </summary>
    Public Function fnLenCheck(ByVal c As Integer, ByVal totlen As Integer, ByVal clen As Integer) As Integer
        If (c <> 8 And c <> 13 And c <> 46 And c <> 32) Then
            If clen > totlen Then
                fnLenCheck = 0
            Else
                If c >= 97 And c <= 122 Then
                    c = c - 32
                End If
                fnLenCheck = c
            End If
        Else
            fnLenCheck = c
        End If
    End Function
    ''' <summary>
    ''' Returns every arrFileSet entry with this name, which can be several entries with different
    ''' paths, or an empty list when none match.
    ''' </summary>
    Public Function GetFileSet(ByVal FileSetName As String) As ArrayList
        GetFileSet = New ArrayList
        Dim objFileSet As New QuadaVio.FileSet
        For Each objFileSet In arrFileSet
            If objFileSet.FileSetName = FileSetName Then
                GetFileSet.Add(objFileSet)
            End If
        Next
        Return GetFileSet
    End Function

    ''' <summary>
    ''' DriveInfo accepts forms such as "C", "C:" or "C:\" and throws ArgumentException for a value
    ''' that is not a drive letter. The enum name is compared as text, so only DriveType.Network
    ''' returns True.
    ''' </summary>
    Public Function isNetworkDrive(ByVal driveletter As String) As Boolean
        Dim d As DriveInfo
        d = New DriveInfo(driveletter)
        If d.DriveType.ToString = "Network" Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
