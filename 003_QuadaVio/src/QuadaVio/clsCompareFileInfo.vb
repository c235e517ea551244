' Sorts FileInfo objects newest first by last write time.
Option Strict Off
Option Explicit On

Namespace QuadaVio
    Public Class clsCompareFileInfo
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim file1, file2 As IO.FileInfo

            file1 = x
            file2 = y
            ' Arguments are swapped, so when y was written later the result is positive and y
            ' sorts before x.
            Compare = System.DateTime.Compare(file2.LastWriteTime, file1.LastWriteTime)

        End Function

    End Class
End Namespace
