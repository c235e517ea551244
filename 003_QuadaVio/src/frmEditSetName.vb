''' <summary>
''' Declares frmEditSetName with no fields, members or handlers of its own.
''' </summary>
Friend Class frmEditSetName

End Class
