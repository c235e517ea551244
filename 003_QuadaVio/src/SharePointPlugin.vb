' Detects an installed SharePoint, prepares local cache folders for it and adds SharePoint entries
' to a folder-view tree for backup selection. isSharePointAvailable probes registry keys and disk
' paths in a fixed order and leaves the stsadm.exe path in the shared gStsadmPath. Custom sites
' and items are kept in the registry as one string joined by ":?", which SpAskCustomSite appends
' to and loadSharePointNodes splits into child nodes tagged "Site Collections" or "Backup Items".
' checkSPUserData recognizes those two tags, and ConvertSPWebSite swaps URL punctuation for %1 to
' %4 codes and back.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms

Public Class SharePointPlugin
    Public Shared gStsadmPath As String
    Public Shared bWss2 As Boolean
    Public Shared gOverrideSPS As String

    Public Shared gstrCustomSites As String
    Public Shared gstrCustomItems As String
    Public Shared mstrSPointTempFolder As String

    ''' <summary>
    ''' Probes in order: the 6.0 key, 12.0, 12.0 in the 64-bit registry view, 14.0, 14.0 in the
    ''' 64-bit view, and then, only if gOverrideSPS is "true", fixed paths and a product registry
    ''' value. Each later probe runs only while bAvail is still False, so the first match wins.
    ''' </summary>
    Public Shared Function isSharePointAvailable() As Boolean
        Dim bAvail As Boolean

        ' Any runtime error resumes at done and returns whatever bAvail held at that point, so an
        ' error before any match yields False.
        On Error GoTo oops
        Dim strStatus As String
        strStatus = GetLocalMachineRegSetting("Microsoft\Shared Tools\Web Server Extensions\6.0", "SharePoint")
        If VB.LCase(strStatus) = "installed" Then
            gstrCustomSites = ""
            'REM Check the installation flag for SharePoint
            gStsadmPath = GetLocalMachineRegSetting("Microsoft\Shared Tools\Web Server Extensions\6.0", "Location")

            gStsadmPath = AppendBS(gStsadmPath) & AppendBS("BIN") & "stsadm.exe"
            ' Unlike the later probes, which need stsadm.exe itself to exist via Dir, this one
            ' only checks that the BIN folder exists.
            If IO.Directory.Exists(IO.Path.GetDirectoryName(gStsadmPath)) Then
                bAvail = True
                ' bWss2 is only ever set to True in this method and never cleared, so a True from
                ' an earlier call persists.
                bWss2 = True
            End If
        End If

        If Not bAvail Then
            strStatus = GetLocalMachineRegSetting("Microsoft\Shared Tools\Web Server Extensions\12.0", "SharePoint")
            If VB.LCase(strStatus) = "installed" Then
                gstrCustomSites = ""
                gStsadmPath = GetLocalMachineRegSetting("Microsoft\Shared Tools\Web Server Extensions\12.0", "Location")

                gStsadmPath = AppendBS(gStsadmPath) & AppendBS("BIN") & "stsadm.exe"
                If Dir(gStsadmPath) <> "" Then
                    bAvail = True
                End If
            End If
        End If

        ' The 64-bit probes give RegQueryEx paths beginning with Software\, whereas
        ' GetLocalMachineRegSetting is given paths without that prefix.
        If QuadaVio.clsProperty.Is64BitOS And bAvail = False Then
            Dim clsReg64 As New RegQueryValue64.RegQueryEx
            strStatus = clsReg64.Get64LocalMachineRegSetting("Software\Microsoft\Shared Tools\Web Server Extensions\12.0", "SharePoint")
            If VB.LCase(strStatus) = "installed" Then
                gstrCustomSites = ""
                gStsadmPath = clsReg64.Get64LocalMachineRegSetting("Software\Microsoft\Shared Tools\Web Server Extensions\12.0", "Location")

                gStsadmPath = AppendBS(gStsadmPath) & AppendBS("BIN") & "stsadm.exe"
                If Dir(gStsadmPath) <> "" Then
                    bAvail = True
                End If
            End If
        End If

        If Not bAvail Then
            strStatus = GetLocalMachineRegSetting("Microsoft\Shared Tools\Web Server Extensions\14.0", "SharePoint")
            If VB.LCase(strStatus) = "installed" Then
                gstrCustomSites = ""
                gStsadmPath = GetLocalMachineRegSetting("Microsoft\Shared Tools\Web Server Extensions\14.0", "Location")

                gStsadmPath = AppendBS(gStsadmPath) & AppendBS("BIN") & "stsadm.exe"
                If Dir(gStsadmPath) <> "" Then
                    bAvail = True
                End If
            End If
        End If

        If QuadaVio.clsProperty.Is64BitOS And bAvail = False Then
            Dim clsReg64 As New RegQueryValue64.RegQueryEx
            strStatus = clsReg64.Get64LocalMachineRegSetting("Software\Microsoft\Shared Tools\Web Server Extensions\14.0", "SharePoint")
            If VB.LCase(strStatus) = "installed" Then
                gstrCustomSites = ""
                gStsadmPath = clsReg64.Get64LocalMachineRegSetting("Software\Microsoft\Shared Tools\Web Server Extensions\14.0", "Location")

                gStsadmPath = AppendBS(gStsadmPath) & AppendBS("BIN") & "stsadm.exe"
                If Dir(gStsadmPath) <> "" Then
                    bAvail = True
                End If
            End If
        End If


        ' The name-based fallbacks run only when nothing was found and gOverrideSPS equals "true"
        ' in any letter case.
        If Not bAvail And VB.LCase(gOverrideSPS) = "true" Then
            If Dir(AppendBS("C:\Program Files\Common Files\Microsoft Shared\Web Server Extensions\60\bin") & "stsadm.exe") <> "" Then
                gStsadmPath = AppendBS("C:\Program Files\Common Files\Microsoft Shared\Web Server Extensions\60\bin") & "stsadm.exe"
                bAvail = True
            End If

            ' This tests gStsadmPath rather than bAvail, so a path left by a registry probe whose
            ' file was missing, or by an earlier call, also skips this and the next fallback.
            If gStsadmPath = "" Then
                If Dir(AppendBS("C:\Program Files\Common Files\Microsoft Shared\Web Server Extensions\12\bin") & "stsadm.exe") <> "" Then
                    gStsadmPath = AppendBS("C:\Program Files\Common Files\Microsoft Shared\Web Server Extensions\12\bin") & "stsadm.exe"
                    bAvail = True
                End If
            End If

            If gStsadmPath = "" Then
                ' The product's own registry value names a folder, and stsadm.exe is appended to
                ' it; a match here also sets bWss2.
                strStatus = GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "stsadm")
                If Dir(AppendBS(strStatus) & "stsadm.exe") <> "" Then
                    gStsadmPath = AppendBS(strStatus) & "stsadm.exe"
                    bAvail = True
                    bWss2 = True
                End If
            End If
        End If
done:
        isSharePointAvailable = bAvail
        Exit Function
oops:
        Resume done
    End Function


    ''' <summary>
    ''' Creates, where absent, three folders under clsProperty.TempPath and keeps the first in the
    ''' shared mstrSPointTempFolder; for example, "SP" gives SP, SP-Temp and SP\Site Collections.
    ''' </summary>
    Public Shared Sub CheckSPointCacheFolder(ByVal strFolderName As String)
        mstrSPointTempFolder = AppendBS(QuadaVio.clsProperty.TempPath) & strFolderName
        ' Dir returns an empty string when no entry by that name is found, and that empty result
        ' triggers the folder creation.
        If Len(Dir(mstrSPointTempFolder, FileAttribute.Directory)) = 0 Then
            IO.Directory.CreateDirectory(AppendBS(mstrSPointTempFolder))
        End If


        Dim strTempFolder As String

        strTempFolder = AppendBS(QuadaVio.clsProperty.TempPath) & strFolderName & "-Temp"
        If Len(Dir(strTempFolder, FileAttribute.Directory)) = 0 Then
            IO.Directory.CreateDirectory(AppendBS(strTempFolder))
        End If

        Dim strTmpPath As String

        strTmpPath = AppendBS(mstrSPointTempFolder) & "Site Collections"
        If Len(Dir(strTmpPath, FileAttribute.Directory)) = 0 Then
            IO.Directory.CreateDirectory(AppendBS(strTmpPath))
        End If

    End Sub

    ''' <summary>
    ''' An empty answer and Cancel both give "", and either does nothing; any other text becomes a
    ''' Site Collections node and is appended to the stored CustomSites list.
    ''' </summary>
    Public Shared Sub SpAskCustomSite(ByVal strPrompt As String, ByVal strTitle As String, ByVal ftree As LogicNP.FolderViewControl.FOVTreeNode,
                               ByVal fv As LogicNP.FolderViewControl.FolderView)
        Dim strCust As String
        strCust = InputBox(strPrompt, strTitle, "")
        If strCust <> "" Then
            loadSharePointNodes(ftree, fv, strCust, "Site Collections")
            Dim strCustomSites As String
            strCustomSites = GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "CustomSites")
            ' For example, a stored "a" plus a new "b" gives "a:?b", and with nothing stored the
            ' result is just "b"; no duplicate check is made.
            strCustomSites = IIf(strCustomSites <> "", strCustomSites & ":?", "") & strCust
            gstrCustomSites = strCustomSites
            SaveLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "CustomSites", strCustomSites)
        End If
    End Sub

    ''' <summary>
    ''' With strType set, adds a single child named strNode carrying strType as UserData; without
    ''' it, the node is filled from the registry lists only when it has no children yet.
    ''' </summary>
    Public Shared Sub loadSharePointNodes(ByVal fExisTree As LogicNP.FolderViewControl.FOVTreeNode,
                                   ByVal fv As LogicNP.FolderViewControl.FolderView, Optional ByVal strNode As String = "",
                                   Optional ByVal strType As String = "")
        On Error GoTo oops
        Dim fnode As LogicNP.FolderViewControl.FOVTreeNode
        Dim tree As LogicNP.FolderViewControl.FOVTreeNode

        tree = fExisTree
        Dim iconIndex As Short
        ' A single icon index is computed up front and passed as both the normal and the selected
        ' image for every node this call adds.
        iconIndex = GetPluginIconIndex("SharePoint", fv, strNode)
        If strType <> "" Then
            fnode = fv.AddCustomNode(tree, LogicNP.FolderViewControl.NodeAddRelationTypes.NodeRelationCHILD, strNode, iconIndex, iconIndex)
            fnode.UserData = strType
        Else
            Dim i As Integer
            Dim arrNodes() As String

            Dim strCustNodes As String
            Dim fchildnode As LogicNP.FolderViewControl.FOVTreeNode
            fchildnode = fExisTree.GetChild(True)
            ' Skipping nodes that already have children stops repeated calls from adding the
            ' registry entries twice.
            If IsNothing(fchildnode) Then
                'Support older versions of QuadaVio for Custom Site Collections instead of only Custom Items
                strCustNodes = GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "CustomSites")
                ' The raw registry string is mirrored into the shared field even when it is empty.
                gstrCustomSites = strCustNodes
                If strCustNodes <> "" Then
                    ' For example, "a:?:?b" splits into "a", "" and "b", and the empty piece is
                    ' skipped below.
                    arrNodes = Split(strCustNodes, ":?")
                    For i = 0 To UBound(arrNodes)
                        If arrNodes(i) <> "" Then
                            fnode = fv.AddCustomNode(tree, LogicNP.FolderViewControl.NodeAddRelationTypes.NodeRelationCHILD, arrNodes(i), iconIndex, iconIndex)
                            fnode.UserData = "Site Collections"
                        End If
                    Next
                End If
                strCustNodes = GetLocalMachineRegSetting("FennoVik, Inc.\QuadaVio\Plugins\SharePoint", "CustomItems")
                gstrCustomItems = strCustNodes
                If strCustNodes <> "" Then
                    arrNodes = Split(strCustNodes, ":?")
                    For i = 0 To UBound(arrNodes)
                        If arrNodes(i) <> "" Then
                            fnode = fv.AddCustomNode(tree, LogicNP.FolderViewControl.NodeAddRelationTypes.NodeRelationCHILD, arrNodes(i), iconIndex, iconIndex)
                            fnode.UserData = "Backup Items"
                        End If
                    Next
                End If
            End If
        End If
        ' The parent is expanded on every path that finishes without an error, whichever branch
        ' ran.
        fExisTree.Expanded = True
        Exit Sub
oops:
        ' After an error, any nodes already added stay in the tree and the parent is not expanded.
        MsgBox("Error in loading SharePoint Nodes, Error: " & Err.Number & " " & Err.Description)
    End Sub

    Public Shared Function checkSPUserData(ByVal strUserData As String) As Boolean
        If strUserData = "Site Collections" Or strUserData = "Backup Items" Then
            Return True
        Else
            ' Returning Nothing from a Boolean function yields False, so the result is True only
            ' for the two tag strings.
            Return Nothing
        End If
    End Function

    Public Shared Function ConvertSPWebSite(ByVal strInput As String, ByVal bConverttoWebSite As Boolean) As String
        ' Resume Next skips any failing Replace and lets the remaining steps run, so execution
        ' reaches the oops label by falling through.
        On Error Resume Next
        Dim TempString As String
        Dim OutputString As String

        If bConverttoWebSite = True Then
            TempString = Replace(strInput, "%1", Chr(58))
            TempString = Replace(TempString, "%2", Chr(47))
            TempString = Replace(TempString, "%3", Chr(92))
            TempString = Replace(TempString, "%4", Chr(63))
        Else
            TempString = Replace(strInput, Chr(58), "%1")
            TempString = Replace(TempString, Chr(47), "%2")
            TempString = Replace(TempString, Chr(92), "%3")
            TempString = Replace(TempString, Chr(63), "%4")
        End If

        OutputString = TempString
oops:
        ConvertSPWebSite = OutputString
    End Function

End Class
