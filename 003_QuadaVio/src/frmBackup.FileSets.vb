' Builds the backup form's two pick lists: registered file types and predefined backup sets.
' SetFileIcons walks HKEY_CLASSES_ROOT and stores the extension names in arrRegFileType and their
' default icons in imgIconList. It then appends two embedded icons and records their positions in
' iIconIndex and eIconIndex. PopulateRegFileType turns the same array into lvFileTypes rows.
' Read_Predefined_Set loads PreBackupset.ini into arrPreBackupSet, and PopulateFileSet turns those
' lines into lvFileSet rows and arrFileSet entries, with folder names resolved by
' GetSpecialFolderPath. Methods that touch controls re-invoke themselves on the form's thread, and
' both loaders set a flag and raise InitCompleted.
#Region "Imports"

Imports Microsoft.Win32
Imports System.IO
Imports QuadaVio.QuadaVio

#End Region

Partial Public Class frmBackup
    Inherits System.Windows.Forms.Form

#Region "Declarations"

#End Region
#Region " Event "
#End Region

#Region " Predefined File Set"
    ''' <summary>
    ''' Treats each HKEY_CLASSES_ROOT subkey whose name starts with "." as an extension and looks up
    ''' an icon only for those with a non-blank default value. Its results go into the shared fields
    ''' arrRegFileType, imgIconList, fIcon and nIndex, which PopulateRegFileType and AddImgIconList1
    ''' read later.
    ''' </summary>
    Private Sub SetFileIcons()
        Dim strName As String = "frmBackup.SetFileIcons"
        Try
            Dim rKey As RegistryKey = Registry.ClassesRoot
            ' The full list of subkey names is kept in a field so that PopulateRegFileType can
            ' walk the same names again without reading the registry.
            arrRegFileType = rKey.GetSubKeyNames()
            For i As Integer = 0 To arrRegFileType.Length - 1
                If Microsoft.VisualBasic.Left(arrRegFileType(i), 1) = "." Then
                    ' Opened for reading only, so an account that cannot write HKEY_CLASSES_ROOT
                    ' still walks every key.
                    Dim rsubkey As RegistryKey = Registry.ClassesRoot.OpenSubKey(arrRegFileType(i), False)
                    ' GetValue(Nothing) reads the key's default value. Trim turns a missing value
                    ' into "", so keys with no default value are skipped entirely.
                    If Trim(rsubkey.GetValue(Nothing)) <> "" Then
                        ' The icon goes into the field fIcon because AddImgIconList takes no
                        ' argument and reads it from there. Invoke waits for the add to finish, so
                        ' the next lookup cannot overwrite the field first.
                        fIcon = clsFileIcon.GetDefaultIcon(arrRegFileType(i), clsFileIcon.IconSize.LargeIcon, "")
                        If Not IsNothing(fIcon) Then
                            AddImgIconList()
                        End If
                        ' nIndex counts every qualifying extension, even one that returned no
                        ' icon. For example, 10 qualifying keys with 2 lookups returning Nothing
                        ' leave 8 images but an nIndex of 10.
                        nIndex += 1
                    End If
                    rsubkey.Close()
                End If
            Next
            ' Runs once after the scan, so the two embedded icons always follow the extension
            ' icons.
            AddImgIconList1()
        Catch ex As Exception
            ' Any exception ends the whole scan, and the list keeps only what was added so far.
            cLog.WriteLog(DateTime.Now.ToString(), clsProperty.ProductVersion, strName + " : " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' The ImageList belongs to the form's thread, so a call from any other thread is re-run there
    ''' through Invoke. Add errors are swallowed, so one unusable icon does not stop the registry
    ''' scan.
    ''' </summary>
    Private Sub AddImgIconList()
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf AddImgIconList))
        Else
            Try
                imgIconList.Images.Add(fIcon)
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Records where the two embedded icons go. With nIndex at 10, iIconIndex becomes 10, nIndex
    ''' and eIconIndex become 11, and the icons are added in that order. These numbers equal the
    ''' real image positions only when every counted extension added an image.
    ''' </summary>
    Private Sub AddImgIconList1()
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf AddImgIconList1))
        Else
            Try
                iIconIndex = nIndex
                ' The resource name is the assembly's root namespace plus the file name. If the
                ' resource is missing, the stream is Nothing, the Icon constructor throws, and the
                ' Catch below handles it.
                Dim stream As Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.iFileType.ico")
                Dim oIcon As New Icon(stream)
                imgIconList.Images.Add(oIcon)
                ' nIndex is advanced only between the two adds, so afterwards it equals eIconIndex
                ' and not the image count.
                nIndex = nIndex + 1
                eIconIndex = nIndex
                stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("QuadaVio.eFileType.ico")
                Dim oIcon1 As New Icon(stream)
                imgIconList.Images.Add(oIcon1)
            Catch ex As Exception
                ' This failure is logged only when DLog is "True" or "DEV-SI"; in any other case
                ' it passes silently.
                If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                    cLog.WriteLog(DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in AddImgIconList1() method :: " & ex.Message)
                End If
            End Try
        End If
    End Sub
    ''' <summary>
    ''' SetFileIcons must fill arrRegFileType before this runs. Otherwise reading Length throws, and
    ''' the exception is logged by the Catch below.
    ''' </summary>
    Private Sub PopulateRegFileType()
        Dim strName As String = "QuadaVio.PopulateRegFileType"
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf PopulateRegFileType))
        Else
            Try
                lvFileTypes.SmallImageList = imgIconList
                lvFileTypes.LargeImageList = imgIconList
                Dim i As Integer
                Dim Index As Integer = 0
                Dim Desc As String
                Dim lvItem As ListViewItem
                ' Clearing the columns first keeps repeated calls from stacking duplicate headers.
                lvFileTypes.Columns.Clear()
                lvFileTypes.View = View.Details
                'List Header for the ListView control
                lvFileTypes.Columns.Add("File Type", 300, HorizontalAlignment.Left)
                lvFileTypes.Columns.Add("Extension", 150, HorizontalAlignment.Left)
                '    Add a ListViewItem for each registered file extension
                For i = 0 To arrRegFileType.Length - 1
                    If Microsoft.VisualBasic.Left(arrRegFileType(i), 1) = "." Then
                        Desc = clsFileIcon.GetFileDescription(arrRegFileType(i))
                        ' An extension with a blank description gets no row and does not advance
                        ' Index.
                        If Desc.Trim <> "" Then
                            ' Index is both the row count and the image index, so row k shows
                            ' image k of imgIconList. That is the right icon only when both scans
                            ' kept the same extensions in the same order.
                            lvItem = New ListViewItem(Desc.Trim, Index)
                            lvItem.SubItems.Add(arrRegFileType(i))
                            lvFileTypes.Items.Add(lvItem)
                            Index = Index + 1
                        End If
                    End If
                Next i
                ' bOverlayFileType is a one-shot flag. The overlay selection is applied once,
                ' after the list is complete, and the flag is then cleared.
                If bOverlayFileType = True Then
                    Overlay_AutoSelect_Types()
                    bOverlayFileType = False
                End If
                SetAutoSelectButtonImage()
                ' CheckFileType and ShowPanel run only after the rows and selection are in place.
                CheckFileType(0)
                ShowPanel()
            Catch ex As Exception
                cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " + strName + " : " + ex.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Reads PreBackupset.ini from the executable's folder, one array element per line. If the file
    ''' is absent, arrPreBackupSet is left unassigned, but the flag is still set and InitCompleted
    ''' is still raised.
    ''' </summary>
    Private Sub Read_Predefined_Set()
        Try
            Dim PreBackupsetFile As String = ""
            Dim objFile As System.IO.FileInfo = Nothing
            Dim i As Integer = 0
            Dim objReader As System.IO.StreamReader
            PreBackupsetFile = Application.StartupPath + "\PreBackupset.ini"
            objFile = New System.IO.FileInfo(PreBackupsetFile)
            If objFile.Exists Then
                objReader = New System.IO.StreamReader(PreBackupsetFile)
                Do While Not objReader.EndOfStream
                    ' ReDim Preserve grows the array by one element for each line read, so its
                    ' length always equals the number of lines read.
                    ReDim Preserve arrPreBackupSet(i)
                    arrPreBackupSet(i) = objReader.ReadLine()
                    i = i + 1
                Loop
                objReader.Close()
            End If
            ' The flag is set whether or not the file existed, so a listener waiting on
            ' InitCompleted is not held up by a missing file.
            bPredefinedSetLoaded = True
            RaiseEvent InitCompleted()
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in Read_Predefined_Set() method :: " & ex.Message)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Handles three kinds of line: those starting with "SpecialFolder", those starting with
    ''' "AutoSelect", and "name/ext,ext" lines. Each row shown adds one image to ImgIconList2, and
    ''' Index keeps the row and image positions in step.
    ''' </summary>
    Private Sub PopulateFileSet()
        Dim strName As String = "QuadaVio.PopulateFileSet"
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf PopulateFileSet))
        Else
            Try
                Dim Index As Integer = 0
                Dim IdxCount As Integer = 0
                lvFileSet.SmallImageList = ImgIconList2
                lvFileSet.LargeImageList = ImgIconList2
                lvFileSet.Columns.Clear()
                lvFileSet.View = View.Details
                lvFileSet.Columns.Add("", 250, HorizontalAlignment.Left)
                lvFileSet.HeaderStyle = ColumnHeaderStyle.None
                ' If Read_Predefined_Set never assigned the array, Length throws here. The Catch
                ' logs it, and the flag and event after the Try still fire.
                While IdxCount < arrPreBackupSet.Length
                    ' IndexOf = 0 means the line starts with "SpecialFolder". Substring(14) skips
                    ' those 13 characters plus one separator, so "SpecialFolder=Desktop" yields
                    ' "Desktop".
                    If arrPreBackupSet(IdxCount).IndexOf("SpecialFolder") = 0 Then
                        If (arrPreBackupSet(IdxCount).Substring(14) = "Desktop") Then
                            ' A known folder gets its own icon and row only when its resolved path
                            ' exists on disk.
                            If System.IO.Directory.Exists(GetSpecialFolderPath("Desktop")) Then
                                ImgIconList2.Images.Add(Image.FromStream(IO.File.OpenRead(Application.StartupPath + "\img\Desktop.ico")))
                                Dim itemX As ListViewItem = New ListViewItem(arrPreBackupSet(IdxCount).Substring(14), Index)
                                Index += 1
                                lvFileSet.Items.Add(itemX)
                            End If
                        ElseIf (arrPreBackupSet(IdxCount).Substring(14) = "My Documents") Then
                            If System.IO.Directory.Exists(GetSpecialFolderPath("My Documents")) Then
                                ImgIconList2.Images.Add(Image.FromStream(IO.File.OpenRead(Application.StartupPath + "\img\Mydocument.ico")))
                                Dim itemX As ListViewItem = New ListViewItem(arrPreBackupSet(IdxCount).Substring(14), Index)
                                Index += 1
                                lvFileSet.Items.Add(itemX)
                            End If
                        ElseIf (arrPreBackupSet(IdxCount).Substring(14) = "Favorites") Then
                            If System.IO.Directory.Exists(GetSpecialFolderPath("Favorites")) Then
                                ImgIconList2.Images.Add(Image.FromStream(IO.File.OpenRead(Application.StartupPath + "\img\Favorites.ico")))
                                Dim itemX As ListViewItem = New ListViewItem(arrPreBackupSet(IdxCount).Substring(14), Index)
                                Index += 1
                                lvFileSet.Items.Add(itemX)
                            End If
                        ElseIf (arrPreBackupSet(IdxCount).Substring(14) = "My Music") Then
                            If System.IO.Directory.Exists(GetSpecialFolderPath("My Music")) Then
                                ImgIconList2.Images.Add(Image.FromStream(IO.File.OpenRead(Application.StartupPath + "\img\Audio.ico")))
                                Dim itemX As ListViewItem = New ListViewItem(arrPreBackupSet(IdxCount).Substring(14), Index)
                                Index += 1
                                lvFileSet.Items.Add(itemX)
                            End If
                        ElseIf (arrPreBackupSet(IdxCount).Substring(14) = "System") Then
                            If System.IO.Directory.Exists(GetSpecialFolderPath("System")) Then
                                ImgIconList2.Images.Add(Image.FromStream(IO.File.OpenRead(Application.StartupPath + "\img\Computer.ico")))
                                Dim itemX As ListViewItem = New ListViewItem(arrPreBackupSet(IdxCount).Substring(14), Index)
                                Index += 1
                                lvFileSet.Items.Add(itemX)
                            End If
                        ElseIf (arrPreBackupSet(IdxCount).Substring(14) = "My Pictures") Then
                            If System.IO.Directory.Exists(GetSpecialFolderPath("My Pictures")) Then
                                ' The pictures entry borrows whatever icon is registered for
                                ' ".jpg".
                                Dim fIcon As Icon = clsFileIcon.GetDefaultIcon(".jpg", clsFileIcon.IconSize.LargeIcon, "")
                                ImgIconList2.Images.Add(fIcon)
                                Dim itemX As ListViewItem = New ListViewItem(arrPreBackupSet(IdxCount).Substring(14), Index)
                                Index += 1
                                lvFileSet.Items.Add(itemX)
                            End If
                        Else
                            ' Any other folder name gets a generic folder icon and a row without
                            ' an existence check.
                            ImgIconList2.Images.Add(Image.FromStream(IO.File.OpenRead(Application.StartupPath + "\img\folder.ico")))
                            Dim itemX As ListViewItem = New ListViewItem(arrPreBackupSet(IdxCount).Substring(14), Index)
                            Index += 1
                            lvFileSet.Items.Add(itemX)
                        End If
                        ' The FileSet entry has its own existence check. GetSpecialFolderPath
                        ' returns "" for a name it does not map, and that path does not exist, so
                        ' such a line gives a row but no FileSet.
                        If System.IO.Directory.Exists(GetSpecialFolderPath(arrPreBackupSet(IdxCount).Substring(14))) Then
                            Dim fs As FileSet = New FileSet()
                            With fs
                                .FileSetName = arrPreBackupSet(IdxCount).Substring(14)
                                .FileSetPath = GetSpecialFolderPath(arrPreBackupSet(IdxCount).Substring(14))
                                .FileSetExt = ""
                            End With
                            arrFileSet.Add(fs)
                        End If
                    ElseIf (arrPreBackupSet(IdxCount).IndexOf("AutoSelect") = 0) Then
                        If clsProperty.AutoSelectLOCK = False Then
                            Dim fIcon As Icon = clsFileIcon.GetDefaultIcon(".ico", clsFileIcon.IconSize.LargeIcon, "")
                            ImgIconList2.Images.Add(fIcon)
                            Dim itemX As ListViewItem = New ListViewItem(arrPreBackupSet(IdxCount).Substring(11), Index)
                            Index += 1
                            lvFileSet.Items.Add(itemX)
                        End If
                    Else
                        If clsProperty.AutoSelectLOCK = False Then
                            Dim sFType As String = arrPreBackupSet(IdxCount).ToString
                            ' n is the position of the first "/". For "Images/.jpg,.png", n is 6,
                            ' the name is "Images", sExtensions is ".jpg,.png", and the icon comes
                            ' from ".jpg". If a line has no "/", n is -1, Substring(0, n) throws,
                            ' and the rest of the file is skipped.
                            Dim n As Integer = arrPreBackupSet(IdxCount).IndexOf("/")
                            Dim sExtensions As String = arrPreBackupSet(IdxCount).Substring(n + 1)
                            Dim val As String
                            If (InStr(sExtensions, ",") <> 0) Then
                                ' The second Substring recomputes sExtensions, so this takes
                                ' everything before its first comma.
                                val = sExtensions.Substring(0, arrPreBackupSet(IdxCount).Substring(n + 1).IndexOf(","))
                            Else
                                val = sExtensions
                            End If
                            Dim fIcon As Icon = clsFileIcon.GetDefaultIcon(val, clsFileIcon.IconSize.LargeIcon, "")
                            ImgIconList2.Images.Add(fIcon)
                            Dim itemX As ListViewItem = New ListViewItem(arrPreBackupSet(IdxCount).Substring(0, n), Index)
                            Index += 1
                            ' Each comma-separated extension becomes its own FileSet under the
                            ' same name, marked with the path "HKEY_CLASSES_ROOT". The example
                            ' line gives two entries.
                            Dim arr() As String = sExtensions.Split(New [Char]() {","c})
                            For i As Integer = 0 To arr.Length - 1
                                Dim fs As FileSet = New FileSet()
                                With fs
                                    .FileSetName = arrPreBackupSet(IdxCount).Substring(0, n)
                                    .FileSetPath = "HKEY_CLASSES_ROOT"
                                    .FileSetExt = arr(i)
                                End With
                                arrFileSet.Add(fs)
                            Next
                            lvFileSet.Items.Add(itemX)
                        End If
                    End If
                    ' A line that shows nothing still advances IdxCount, so every line is visited
                    ' once.
                    IdxCount += 1
                End While
            Catch ex As Exception
                cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "[Failure] in Procedure: " + strName + " : " + ex.Message)
            End Try
            ' These run outside the Try, so the flag is set and InitCompleted is raised even after
            ' a parse failure.
            bFileSetLoaded = True
            RaiseEvent InitCompleted()
        End If
    End Sub

    ''' <summary>
    ''' Maps a folder display name to a path and returns "" for unmapped names or on error. When the
    ''' process runs under the "system" account, Desktop-based folders are rebuilt from the current
    ''' user's User Shell Folders values.
    ''' </summary>
    Private Function GetSpecialFolderPath(ByVal sFolder As String) As String
        Dim sPath As String = ""
        Try
            Dim rKey As RegistryKey = Nothing
            ' If this key cannot be opened, rKey is Nothing. The system-account branches then
            ' throw into the Catch, and the result is "".
            rKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders", True)

            If sFolder = "Application Data" Then
                ' This branch tests clsProperty.CurrentUserName, while the Desktop-based branches
                ' below test Environment.UserName.
                If clsProperty.CurrentUserName.ToLower <> "system" Then
                    sPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
                End If
            ElseIf sFolder = "Comman Application Data" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            ElseIf sFolder = "Command Program Files" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles)
            ElseIf sFolder = "Cookies" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.Cookies)
            ElseIf sFolder = "Desktop" Then
                If Environment.UserName.ToLower <> "system" Then
                    sPath = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
                Else
                    ' Under the system account, the raw Desktop value is used. A "LocalService" or
                    ' "Default User" profile segment in it is replaced by
                    ' clsProperty.CurrentUserName, and only the first of these that matches is
                    ' replaced.
                    sPath = rKey.GetValue(sFolder)
                    If InStr(sPath, "LocalService", CompareMethod.Text) > 0 Then
                        sPath = sPath.Replace("LocalService", clsProperty.CurrentUserName)
                    ElseIf InStr(sPath, "Default User", CompareMethod.Text) > 0 Then
                        sPath = sPath.Replace("Default User", clsProperty.CurrentUserName)
                    End If
                End If
            ElseIf sFolder = "Favorites" Then
                If Environment.UserName.ToLower <> "system" Then
                    sPath = Environment.GetFolderPath(Environment.SpecialFolder.Favorites)
                Else
                    ' Favorites is derived from the Desktop value. Replace changes every "Desktop"
                    ' in the path, not only the last folder.
                    sPath = rKey.GetValue("Desktop")
                    If InStr(sPath, "LocalService", CompareMethod.Text) > 0 Then
                        sPath = sPath.Replace("LocalService", clsProperty.CurrentUserName)
                    ElseIf InStr(sPath, "Default User", CompareMethod.Text) > 0 Then
                        sPath = sPath.Replace("Default User", clsProperty.CurrentUserName)
                    End If
                    sPath = sPath.Replace("Desktop", "Favorites")
                End If
            ElseIf sFolder = "History" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.History)
            ElseIf sFolder = "Internet Cache" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.InternetCache)
            ElseIf sFolder = "Local Application Data" Then
                sPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            ElseIf sFolder = "My Documents" Then
                If Environment.UserName.ToLower <> "system" Then
                    sPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
                Else
                    ' My Documents is built the same way from the Desktop value, with the folder
                    ' name swapped at the end.
                    sPath = rKey.GetValue("Desktop")
                    If InStr(sPath, "LocalService", CompareMethod.Text) > 0 Then
                        sPath = sPath.Replace("LocalService", clsProperty.CurrentUserName)
                    ElseIf InStr(sPath, "Default User", CompareMethod.Text) > 0 Then
                        sPath = sPath.Replace("Default User", clsProperty.CurrentUserName)
                    End If
                    sPath = sPath.Replace("Desktop", "My Documents")
                End If
            ElseIf sFolder = "My Music" Then
                If Environment.UserName.ToLower <> "system" Then
                    sPath = Environment.GetFolderPath(Environment.SpecialFolder.MyMusic)
                Else
                    ' My Music is placed inside My Documents by rewriting "Desktop" in the Desktop
                    ' path.
                    sPath = rKey.GetValue("Desktop")
                    If InStr(sPath, "LocalService", CompareMethod.Text) > 0 Then
                        sPath = sPath.Replace("LocalService", clsProperty.CurrentUserName)
                    ElseIf InStr(sPath, "Default User", CompareMethod.Text) > 0 Then
                        sPath = sPath.Replace("Default User", clsProperty.CurrentUserName)
                    End If
                    sPath = sPath.Replace("Desktop", "My Documents\My Music")
                End If
            ElseIf sFolder = "My Pictures" Then
                If Environment.UserName.ToLower <> "system" Then
                    sPath = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures)
                Else
                    ' My Pictures is derived just like My Music, also under My Documents.
                    sPath = rKey.GetValue("Desktop")
                    If InStr(sPath, "LocalService", CompareMethod.Text) > 0 Then
                        sPath = sPath.Replace("LocalService", clsProperty.CurrentUserName)
                    ElseIf InStr(sPath, "Default User", CompareMethod.Text) > 0 Then
                        sPath = sPath.Replace("Default User", clsProperty.CurrentUserName)
                    End If
                    sPath = sPath.Replace("Desktop", "My Documents\My Pictures")
                End If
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
        Catch ex As Exception
            If clsProperty.DLog = "True" Or clsProperty.DLog = "DEV-SI" Then
                cLog.WriteLog(DateTime.Now.ToString(), clsProperty.ProductVersion, "DEV-LOG : Error in GetSpecialFolderPath() method :: " & ex.Message)
            End If
        End Try
        ' Returns "" for unmapped names or after an exception, and callers test existence on that
        ' value.
        Return sPath
    End Function
#End Region

End Class
