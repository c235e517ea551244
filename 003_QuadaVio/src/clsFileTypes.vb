''' <summary>A file type of a backup set: its name, extension, include/exclude status and whether the user typed it.</summary>
Public Class clsFileTypes
    Public FileTypeName As String
    Public FileTypeExt As String
    Public FileTypeStatus As Integer
    Public UserDefined As Boolean
End Class

Namespace QuadaVio
    ''' <summary>One extension or folder of a named file set (as read from PreBackupset.ini).</summary>
    Public Class FileSet
        Public FileSetName As String
        Public FileSetExt As String
        Public FileSetPath As String
    End Class
End Namespace

Public Enum FileTypeStatus
    Exclude = 1
    Include = 2
    Clear = 3
End Enum

Public Enum PurgeMethod
    Days = 0
    Sets = 1
End Enum

Public Enum PatchModeEnum
    DiffMode = 0
    Rollforwards = 1
End Enum

Public Enum OverlayIcons
    None = 0
End Enum

Public Enum eCaseType
    ecaseLowercase = 0
    ecaseUppercase = 1
    ecaseMixedcase = 2
End Enum
