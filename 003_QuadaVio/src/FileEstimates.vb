' Estimates how many files match a pattern under a path and how many bytes they hold, and keeps
' the shared clsProperty.FileList and its TotalFiles and TotalSize totals in step. An
' EstimateFiles object is built for one path, pattern and mode. GetFileEstimate then checks the
' list for an existing entry and measures either the directory tree or the single file. It adds,
' adjusts or skips an entry according to its mode and the nearest listed ancestor. Mode 1 adds to
' the totals, mode 2 keeps an entry but takes its count off them, and mode 3 drops it. Entries are
' cFile objects whose State is waited on until it reaches Completed.
Imports System.IO
Imports System.Data.SqlClient
Imports QuadaVio.QuadaVio
Public Class EstimateFiles
    Dim sPath As String
    Dim sType As String
    ''' <summary>
    ''' Mode is 1, 2 or 3 in the branches below; any other value matches none of them and leaves the
    ''' list and totals unchanged.
    ''' </summary>
    Dim Mode As Integer
    ''' <summary>
    ''' When True, a directory whose ancestor is already listed is measured but leaves that ancestor
    ''' and the totals alone; the single-file branch ignores this flag.
    ''' </summary>
    Dim isFileSet As Boolean
    Dim objLock As New clsProperty()
    Dim clog As New ClientLog()
    ''' <summary>
    ''' Only stores the arguments; no disk access happens until GetFileEstimate runs.
    ''' </summary>
    Public Sub New(ByVal sDirPath As String, ByVal sFileType As String, ByVal nMode As Integer, Optional ByVal bFileSet As Boolean = False)
        sPath = sDirPath
        sType = sFileType
        Mode = nMode
        isFileSet = bFileSet
    End Sub
    ''' <summary>
    ''' All work sits inside one Try, so an I/O error is only logged; nIdx stays -1 unless this call
    ''' added an entry, and only then is an entry marked Completed after the Try.
    ''' </summary>
    Public Sub GetFileEstimate()
        Dim nIdx As Integer = -1
        Dim estPath As cFile
        Try
            Dim oFileDetails As cFile
            oFileDetails = New cFile
            Dim nCount As Integer = 0
            Dim nSize As Long = 0
            Dim oDrive As New DirectoryInfo(sPath)
            ' FileInfo on the same path serves the case where sPath is a file; its Length throws
            ' when the path is neither a directory nor a file, and the Catch logs that.
            Dim sFile As New FileInfo(sPath)
            clog.WriteLog(Date.Now.ToString, "Get   FileEstimate", "Array List Starting")
            For Each estPath In clsProperty.FileList
                clog.WriteLog(Date.Now.ToString, "Get   FileEstimate", estPath.Extn)
            Next
            clog.WriteLog(Date.Now.ToString, "GetFileEstimate", "File Type: " & sType & "   Mode:" & Mode)
            ' When an entry for this path and pattern exists, isAlreadyExist waits for it and
            ' applies any mode change, so nothing is measured twice.
            If Not isAlreadyExist() Then
                If oDrive.Exists Then
                    ' nCount starts at 0 and GetDirSize adds one per matching file across every
                    ' subdirectory.
                    nSize = GetDirSize(sPath, sType, nCount)
                    oFileDetails.Path = sPath
                    oFileDetails.Extn = sType
                    oFileDetails.nMode = Mode
                    oFileDetails.NCount = nCount
                    oFileDetails.NSize = nSize
                    oFileDetails.State = ProcessState.Running
                    ' A path of three characters or fewer is taken as a drive root such as C:\,
                    ' which has no parent to check.
                    If sPath.Length <= 3 Then
                        If Mode = 1 Then
                            clsProperty.FileList.Add(oFileDetails)
                            System.Threading.Thread.Sleep(500)
                            nIdx = clsProperty.FileList.Count - 1
                            clsProperty.TotalFiles += nCount
                            clsProperty.TotalSize += nSize
                        End If
                    Else
                        Dim nParentIndex As Integer
                        ' Searches from the parent upward, so this path itself never counts as its
                        ' own listed ancestor.
                        If Not VerifyParent(oDrive.Parent.FullName, nParentIndex) Then
                            If Mode = 1 Then
                                clsProperty.FileList.Add(oFileDetails)
                                nIdx = clsProperty.FileList.Count - 1
                                clsProperty.TotalFiles += nCount
                                clsProperty.TotalSize += nSize
                            End If
                        Else
                            If Not isFileSet Then
                                Dim oFile As New cFile
                                oFile = clsProperty.FileList.Item(nParentIndex)
                                ' Example: ancestor C:\data is mode 1 with 100 files and 4000
                                ' bytes; C:\data\tmp in mode 2 with 30 files and 1000 bytes is
                                ' listed, the ancestor drops to 70 files and 3000 bytes, and the
                                ' totals fall by 30 and 1000.
                                If oFile.nMode <> Mode Then
                                    If oFile.nMode = 1 And oFileDetails.nMode = 2 Then
                                        clsProperty.FileList.Add(oFileDetails)
                                        nIdx = clsProperty.FileList.Count - 1
                                        oFile.NCount -= oFileDetails.NCount
                                        oFile.NSize -= oFileDetails.NSize
                                        clsProperty.TotalFiles -= oFileDetails.NCount
                                        clsProperty.TotalSize -= oFileDetails.NSize
                                    ElseIf oFile.nMode = 1 And (oFileDetails.nMode = 2 Or oFileDetails.nMode = 3) Then
                                        oFile.NCount -= oFileDetails.NCount
                                        oFile.NSize -= oFileDetails.NSize
                                        clsProperty.TotalFiles -= oFileDetails.NCount
                                        clsProperty.TotalSize -= oFileDetails.NSize
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    oFileDetails.Path = sPath
                    oFileDetails.Extn = sType
                    oFileDetails.nMode = Mode
                    ' Here sPath is a single file, counted as one file of its own length.
                    oFileDetails.NCount = 1
                    oFileDetails.NSize = sFile.Length

                    ' A specific pattern is added without an ancestor check; only the exact
                    ' pattern *.* is matched against listed parents.
                    If sType <> "*.*" Then
                        If Mode = 1 Then
                            clsProperty.FileList.Add(oFileDetails)
                            nIdx = clsProperty.FileList.Count - 1
                            clsProperty.TotalFiles += 1
                            clsProperty.TotalSize += oFileDetails.NSize
                        End If
                    Else
                        Dim nParentIndex As Integer
                        If Not VerifyParent(oDrive.Parent.FullName, nParentIndex) Then
                            If Mode = 1 Then
                                clsProperty.FileList.Add(oFileDetails)
                                nIdx = clsProperty.FileList.Count - 1
                                clsProperty.TotalFiles += 1
                                clsProperty.TotalSize += oFileDetails.NSize
                            End If
                        Else
                            Dim oFile As New cFile
                            oFile = clsProperty.FileList.Item(nParentIndex)
                            If oFile.nMode <> Mode Then
                                ' A mode 2 file under an included ancestor is listed, a mode 3 file
                                ' is not, and one file and its size are taken off the ancestor and
                                ' the totals.
                                If oFile.nMode = 1 And oFileDetails.nMode = 2 Then
                                    clsProperty.FileList.Add(oFileDetails)
                                    nIdx = clsProperty.FileList.Count - 1
                                    oFile.NCount -= 1
                                    oFile.NSize -= oFileDetails.NSize
                                    clsProperty.TotalFiles -= 1
                                    clsProperty.TotalSize -= oFileDetails.NSize
                                ElseIf oFile.nMode = 1 And oFileDetails.nMode = 3 Then
                                    oFile.NCount -= 1
                                    oFile.NSize -= oFileDetails.NSize
                                    clsProperty.TotalFiles -= 1
                                    clsProperty.TotalSize -= oFileDetails.NSize
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            clog.WriteLog(Date.Now.ToString, "GetFileEstimate", "Error: " & ex.Message)
        End Try
        If nIdx <> -1 Then
            clog.WriteLog(Date.Now.ToString, "Get   FileEstimate", "Array List")
            For Each estPath In clsProperty.FileList
                clog.WriteLog(Date.Now.ToString, "Get   FileEstimate", estPath.Extn)
            Next
            Dim fPath As New cFile()
            ' The index is found again by path and pattern instead of reusing nIdx, since
            ' isAlreadyExist can remove entries from the list after the Add.
            nIdx = getArrayIndex(sPath, sType)
            fPath = clsProperty.FileList.Item(nIdx)
            Dim sExtn As String = fPath.Extn
            fPath.State = ProcessState.Completed

            clog.WriteLog(Date.Now.ToString, "GetFileEstimate", "Current Index:" & fPath.Extn & " is " & nIdx.ToString)
            ' Removing and re-adding moves the same object to the end of the list; its Completed
            ' state is already set, so a waiter holding that object sees it.
            clsProperty.FileList.RemoveAt(nIdx)
            clsProperty.FileList.Add(fPath)
            clog.WriteLog(Date.Now.ToString, "Get   FileEstimate", "Thread " & fPath.Extn & " Completed")
            clog.WriteLog(Date.Now.ToString, "Get   FileEstimate", "Array List After Remove")
            For Each estPath In clsProperty.FileList
                clog.WriteLog(Date.Now.ToString, "Get   FileEstimate", estPath.Extn)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when no entry matches the path and pattern; otherwise it polls every 200
    ''' ms until that entry is Completed, then reconciles its mode with this request.
    ''' </summary>
    Private Function isAlreadyExist() As Boolean
        Dim nIdx As Integer = getArrayIndex(sPath, sType)
        If nIdx < 0 Then
            isAlreadyExist = False
        Else
            Dim objCfile As New cFile
            objCfile = clsProperty.FileList.Item(nIdx)
            While objCfile.State <> ProcessState.Completed
                Threading.Thread.Sleep(200)
            End While
            clog.WriteLog(Date.Now.ToString, "isAlreadyExist", "Thread Status Completed")
            If objCfile.State = ProcessState.Completed Then
                ' Example: a mode 1 entry with 10 files and 5000 bytes requested again in mode 2
                ' takes 10 and 5000 off the totals and becomes mode 2; a later mode 1 request adds
                ' them back.
                If objCfile.nMode = Mode Then
                    isAlreadyExist = True
                Else
                    ' A Mode outside 1 to 3 that differs from the entry falls through every
                    ' branch, and the function returns False.
                    If Mode = 1 Then
                        clsProperty.TotalFiles += objCfile.NCount
                        clsProperty.TotalSize += objCfile.NSize
                        objCfile.nMode = 1
                        isAlreadyExist = True

                    ElseIf Mode = 2 Then
                        clsProperty.TotalFiles -= objCfile.NCount
                        clsProperty.TotalSize -= objCfile.NSize
                        objCfile.nMode = 2
                        isAlreadyExist = True
                    ElseIf Mode = 3 Then
                        ' A mode 2 entry is already off the totals, so only other modes are
                        ' subtracted before the entry leaves the list.
                        If objCfile.nMode <> 2 Then
                            clsProperty.TotalFiles -= objCfile.NCount
                            clsProperty.TotalSize -= objCfile.NSize
                        End If
                        clsProperty.FileList.Remove(objCfile)
                        clog.WriteLog(Date.Now.ToString, "isAlreadyExist", "cleared")
                        isAlreadyExist = True
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Walks from drPath up through each ancestor to the drive root and returns True with idx at
    ''' the first entry listed with the same pattern, or False with idx at -1. Example: C:\a\b
    ''' checks C:\a\b, then C:\a, then C:\.
    ''' </summary>
    Private Function VerifyParent(ByVal drPath As String, ByRef idx As Integer) As Boolean
        Dim Drv As New DirectoryInfo(drPath)
        If drPath.Length <= 3 Then
            idx = getArrayIndex(drPath, sType)
            If idx < 0 Then
                VerifyParent = False
            Else
                VerifyParent = True
            End If
        Else
            Dim rPath As String = Drv.Root.ToString
            Dim vBool As Boolean = False
            While Not vBool
                idx = getArrayIndex(drPath, sType)
                If idx < 0 Then
                    ' The walk stops at the root, compared as the string that Root gives, such as
                    ' C:\.
                    If drPath = rPath Then
                        VerifyParent = False
                        Exit While
                    Else
                        drPath = Drv.Parent.FullName
                        Drv = New DirectoryInfo(drPath)
                    End If
                Else
                    VerifyParent = True
                    Exit While
                End If
            End While
        End If
    End Function

    ''' <summary>
    ''' Counts matching files recursively and skips System Volume Information; an error in a
    ''' directory shows a message box and that call returns 0, while the parent keeps what it has
    ''' counted.
    ''' </summary>
    Private Function GetFileCount(ByVal sPath As String, ByVal sType As String) As Long
        Dim oDrive As DirectoryInfo
        Dim findDrive As Long
        Dim nCount As Long = 0
        oDrive = New DirectoryInfo(sPath)
        Try
            nCount = oDrive.GetFiles(sType).Length
            Dim d As DirectoryInfo
            For Each d In oDrive.GetDirectories
                If d.Name <> "System Volume Information" Then
                    nCount += GetFileCount(d.FullName, sType)
                End If
            Next
            findDrive = nCount
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
        Return findDrive
    End Function

    ''' <summary>
    ''' Sums file lengths recursively and adds one to the ByRef nCount per matching file, so the
    ''' caller must start nCount at 0. On an error, such as a denied directory, the sum gathered so
    ''' far for that directory is returned and counts already added remain.
    ''' </summary>
    Public Function GetDirSize(ByVal sDirPath As String, ByVal sFileType As String, ByRef nCount As Integer) As Long
        Dim DirSize As Long = 0
        Try
            Dim oDrive As DirectoryInfo = New DirectoryInfo(sDirPath)
            Dim Files As FileInfo()
            Files = oDrive.GetFiles(sFileType)
            Dim File As FileInfo
            For Each File In Files
                DirSize += File.Length
                nCount += 1
            Next
            Dim d As DirectoryInfo
            For Each d In oDrive.GetDirectories
                If d.Name <> "System Volume Information" Then
                    DirSize += GetDirSize(d.FullName, sFileType, nCount)
                End If
            Next
            GetDirSize = DirSize
        Catch ex As Exception
            GetDirSize = DirSize
        End Try
    End Function

    Public Function GetDrives() As String()
        ' Returns each logical drive root, such as C:\, the three-character form that the root
        ' checks above rely on.
        Return Directory.GetLogicalDrives()
    End Function

    Public Function GetFileSize(ByVal sFilePath As String) As Integer
        Dim getSize As FileInfo = New FileInfo(sFilePath)
        ' Lengths above Integer.MaxValue make this conversion throw OverflowException.
        Return CType(getSize.Length, Integer)

    End Function

    ''' <summary>
    ''' Linear search for the first entry with exactly this path and pattern, returning its position
    ''' or -1; an exception during the loop also gives -1.
    ''' </summary>
    Public Function getArrayIndex(ByVal strPath As String, ByVal strFileExt As String) As Integer
        Dim oData As New cFile
        Dim nCnt As Integer = -1
        Dim nIdx As Integer = -1
        Try
            For Each oData In clsProperty.FileList
                nCnt = nCnt + 1
                If oData.Path = strPath And oData.Extn = strFileExt Then
                    nIdx = nCnt
                    clog.WriteLog(Date.Now.ToString, "getArrayIndex", strFileExt & nIdx.ToString)
                    Exit For
                End If
            Next
            getArrayIndex = nIdx
        Catch ex As Exception
            getArrayIndex = -1
        End Try

    End Function

    ''' <summary>
    ''' KB, MB and GB hold the upper bounds of the KB, MB and GB ranges, so each range divides by
    ''' the bound below it. Example: 2048 gives 2 KB and 5242880 gives 5 MB. A value of exactly
    ''' 1024^3, or one above 1024^4, matches no branch and returns an empty string.
    ''' </summary>
    Private Function FormatFileSize(ByVal n As Long) As String
        Dim sRet As String = ""
        Dim KB As Integer = CType(1024 ^ 2, Integer)
        Dim MB As Integer = CType(1024 ^ 3, Integer)
        Dim GB As Long = CType(1024 ^ 4, Long)
        If n < 1024 Then
            sRet = n.ToString() & " Bytes"
        ElseIf n >= 1024 And n < KB Then
            sRet = Math.Round((n / 1024), 2).ToString() & " KB"
        ElseIf n >= KB And n < MB Then
            sRet = Math.Round((n / KB), 2).ToString() & " MB"
        ElseIf n > MB And n <= GB Then
            sRet = Math.Round((n / MB), 2).ToString() & " GB"
        End If
        Return sRet
    End Function
End Class

''' <summary>
''' One list entry: a path, its pattern, its mode, and the file count and byte size it contributes,
''' plus a state that isAlreadyExist waits on until it reaches Completed.
''' </summary>
Public Class cFile
    Dim _path As String
    Dim _extn As String
    Dim _nMode As Integer
    Dim _count As Integer
    Dim _size As Long
    ''' <summary>
    ''' State is stored as an Integer and cast to ProcessState by the property.
    ''' </summary>
    Dim _state As Integer


    Public Property Path() As String
        Get
            Return _path
        End Get
        Set(ByVal Value As String)
            _path = Value
        End Set
    End Property
    Public Property Extn() As String
        Get
            Return _extn
        End Get
        Set(ByVal Value As String)
            _extn = Value
        End Set
    End Property
    Public Property nMode() As Integer
        Get
            Return _nMode
        End Get
        Set(ByVal Value As Integer)
            _nMode = Value
        End Set
    End Property
    Public Property NCount() As Integer
        Get
            Return _count
        End Get
        Set(ByVal Value As Integer)
            _count = Value
        End Set
    End Property
    Public Property NSize() As Long
        Get
            Return _size
        End Get
        Set(ByVal Value As Long)
            _size = Value
        End Set
    End Property
    Public Property State() As ProcessState
        Get
            Return CType(_state, ProcessState)
        End Get
        Set(ByVal Value As ProcessState)
            _state = Value
        End Set
    End Property

End Class
