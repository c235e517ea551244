' Holds version text and shared string builders for a change log, developer notes and ten numbered
' note buffers, all shared across instances; GetOtherNotes1 swaps in a fresh empty first buffer
' and returns it.
Partial Public Class clVersions
    Public Shared strCurrentVersion As String = "V 11.17.7.2"
    Public Shared strVerRelDate As String = "10-17-2017"
    Public Shared strChangeLog As New Text.StringBuilder
    Public Shared strDevNotes As New Text.StringBuilder
    Public Shared strOtherNotes1 As New Text.StringBuilder
    Public Shared strOtherNotes2 As New Text.StringBuilder
    Public Shared strOtherNotes3 As New Text.StringBuilder
    Public Shared strOtherNotes4 As New Text.StringBuilder
    Public Shared strOtherNotes5 As New Text.StringBuilder
    Public Shared strOtherNotes6 As New Text.StringBuilder
    Public Shared strOtherNotes7 As New Text.StringBuilder
    Public Shared strOtherNotes8 As New Text.StringBuilder
    Public Shared strOtherNotes9 As New Text.StringBuilder
    Public Shared strOtherNotes10 As New Text.StringBuilder

    Public Function GetOtherNotes1() As Text.StringBuilder
        ' Replacing the shared field drops any text appended before, and every later reader of
        ' strOtherNotes1 sees the new builder.
        strOtherNotes1 = New Text.StringBuilder
        GetOtherNotes1 = strOtherNotes1
    End Function
End Class
