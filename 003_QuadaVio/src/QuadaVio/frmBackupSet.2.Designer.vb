Imports LogicNP.FolderViewControl

Namespace QuadaVio
Partial Class frmBackupSet
    Inherits System.Windows.Forms.Form


End Class
End Namespace
