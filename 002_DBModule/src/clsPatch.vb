''' <summary>
''' Holds four values (a flag for whether a record exists, a base patch name, a patch count and a
''' catalog ID), each in a private field behind a read/write property that stores and returns it
''' unchanged, with no validation, no link between them and only the type defaults (False, Nothing,
''' 0) until set.
''' </summary>
Public Class clsPatch

    Private bRecordExists As Boolean
    Private strBasePatchName As String
    Private lngPatchCount As Long
    Private lngCatalogID As Long

    Public Property RecordExists As Boolean
        Get
            Return bRecordExists
        End Get
        Set(value As Boolean)
            bRecordExists = value
        End Set
    End Property

    Public Property BasePatchName As String
        Get
            Return strBasePatchName
        End Get
        Set(value As String)
            strBasePatchName = value
        End Set
    End Property

    Public Property PatchCount As Long
        Get
            Return lngPatchCount
        End Get
        Set(value As Long)
            lngPatchCount = value
        End Set
    End Property

    Public Property CatalogID As Long
        Get
            Return lngCatalogID
        End Get
        Set(value As Long)
            lngCatalogID = value
        End Set
    End Property
End Class
