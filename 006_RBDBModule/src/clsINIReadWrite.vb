''' <summary>
''' Reads and writes values of INI files ([section] and key=value lines), in managed code. Sections
''' and keys match without regard to case; a missing file, section or key reads as the default, and
''' a write adds the file, section or key that is missing.
''' </summary>
Public Class clsINIReadWrite

    Public Function INIRead(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, Optional ByVal DefaultValue As String = "") As String
        ' A missing file gives the default without raising an error.
        If Not System.IO.File.Exists(INIPath) Then Return DefaultValue
        Dim inSection As Boolean = False
        For Each line As String In System.IO.File.ReadAllLines(INIPath)
            Dim text As String = line.Trim()
            If text.StartsWith("[") AndAlso text.EndsWith("]") Then
                ' Each bracketed header sets or clears inSection, so keys under a later header
                ' with a different name are ignored.
                inSection = String.Equals(text.Substring(1, text.Length - 2).Trim(), SectionName, StringComparison.OrdinalIgnoreCase)
            ElseIf inSection AndAlso Not text.StartsWith(";") AndAlso text.Contains("=") Then
                Dim eq As Integer = text.IndexOf("="c)
                ' The first matching key in the section wins, compared without case: key "port"
                ' matches "PORT = 80".
                If String.Equals(text.Substring(0, eq).Trim(), KeyName, StringComparison.OrdinalIgnoreCase) Then
                    Dim value As String = text.Substring(eq + 1).Trim()
                    ' One pair of surrounding quotes is removed after trimming, so "C:\x" in
                    ' quotes reads as C:\x.
                    If value.Length >= 2 AndAlso value.StartsWith("""") AndAlso value.EndsWith("""") Then value = value.Substring(1, value.Length - 2)
                    Return value
                End If
            End If
        Next
        Return DefaultValue
    End Function

    Public Sub INIWrite(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String, ByVal TheValue As String)
        Dim lines As New List(Of String)
        ' New files are written as UTF-8 without a byte order mark. An existing file keeps the
        ' encoding the reader detects, which is read after the lines so that detection has
        ' happened.
        Dim encoding As System.Text.Encoding = New System.Text.UTF8Encoding(False)
        If System.IO.File.Exists(INIPath) Then
            Using reader As New System.IO.StreamReader(INIPath, encoding, True)
                Do While reader.Peek() >= 0
                    lines.Add(reader.ReadLine())
                Loop
                encoding = reader.CurrentEncoding
            End Using
        End If
        Dim sectionLine As Integer = -1
        ' insertAt follows the last non-blank line of the matching section, so a new key lands
        ' after its entries and before trailing blank lines.
        Dim insertAt As Integer = -1
        For i As Integer = 0 To lines.Count - 1
            Dim text As String = lines(i).Trim()
            If text.StartsWith("[") AndAlso text.EndsWith("]") Then
                ' The next header ends the matching section; only the first section with this name
                ' is searched.
                If sectionLine >= 0 Then Exit For
                If String.Equals(text.Substring(1, text.Length - 2).Trim(), SectionName, StringComparison.OrdinalIgnoreCase) Then
                    sectionLine = i
                    insertAt = i + 1
                End If
            ElseIf sectionLine >= 0 AndAlso text <> "" Then
                insertAt = i + 1
                Dim eq As Integer = text.IndexOf("="c)
                ' eq > 0 requires a key name before '='. The whole line is rewritten as
                ' KeyName=TheValue in the caller's spelling, dropping the old spacing and quotes.
                If eq > 0 AndAlso Not text.StartsWith(";") AndAlso String.Equals(text.Substring(0, eq).Trim(), KeyName, StringComparison.OrdinalIgnoreCase) Then
                    lines(i) = KeyName & "=" & TheValue
                    System.IO.File.WriteAllLines(INIPath, lines, encoding)
                    Return
                End If
            End If
        Next
        ' A missing section gets its header appended at the end, with the key right after it.
        If sectionLine < 0 Then
            lines.Add("[" & SectionName & "]")
            insertAt = lines.Count
        End If
        ' For [A], x=1, a blank line, then [B], insertAt is 2, so the new key goes after x=1.
        lines.Insert(insertAt, KeyName & "=" & TheValue)
        System.IO.File.WriteAllLines(INIPath, lines, encoding)
    End Sub

End Class
