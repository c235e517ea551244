Partial Public Class frmBackup

    ''' <summary>The images of the file-type lists: 0 not chosen, 1 chosen.</summary>
    Public Enum bitMap
        nochk = 0
        chk = 1
    End Enum

    ''' <summary>Left-pads a value to a fixed length with the first character of strToPad ("7" to "007").</summary>
    Function padstr(ByVal strValue As String, ByVal strToPad As String,
                    ByVal FixLen As Integer, ByVal HexTxt As Boolean) As String
        If Len(strValue) < FixLen Then
            padstr = strValue.PadLeft(FixLen, CChar(strToPad))
        Else
            padstr = strValue
        End If
    End Function

    ''' <summary>
    ''' Makes "My Computer" with the drives the root of the folder tree, remembers the root for
    ''' the selections that are loaded later and selects it, so that its drives are listed.
    ''' </summary>
    Private Sub FolderViewSetup()
        If Me.InvokeRequired Then
            Me.Invoke(New MethodInvoker(AddressOf FolderViewSetup))
            Exit Sub
        End If
        Me.folderView.SetSpecialFolderAsRoot(LogicNP.FolderViewControl.SpecialFolders.Drives)
        clsBackup.RootNode = folderView.GetFirstNode.ID
        Me.folderView.SelectNode(Me.folderView.GetFirstNode.Path, True)
    End Sub
End Class
