Option Strict Off
Option Explicit On

Imports RBSysLibNet82.RBTreeViewItemNet82
Imports RBSysLibNet82.RBClipClasses
Imports RBSysLibNet82.RBMiscNet82
Imports RBSysLibNet82.RBRemoteAdminNet82.RBRemoteAdmin
Imports RBSysLibNet82.RBRemoteAdminNet82.RBRemoteBaseTypes
Imports RBSysLibNet82.RBStringTableNet82
Imports RBSysLibNet82.RBSysModNet82.RBSysMod

Namespace QuadaVio
Partial Public Class frmBackupSet
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
#End Region

End Class
End Namespace
