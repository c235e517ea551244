Imports System.IO
Imports System.Windows.Forms

''' <summary>
''' The program reads its images, languages and ini files beside itself (Application.StartupPath).
''' In a test that is the test host's folder, so the files that the build puts beside the program
''' are copied there once.
''' </summary>
Public Module ProgramFolder
    Private prepared As Boolean

    Public Sub Prepare()
        If prepared Then Exit Sub
        prepared = True
        Dim source As String = AppDomain.CurrentDomain.BaseDirectory
        Dim target As String = Application.StartupPath
        If String.Equals(Path.GetFullPath(source).TrimEnd("/"c, "\"c), Path.GetFullPath(target).TrimEnd("/"c, "\"c)) Then Exit Sub
        For Each name As String In New String() {"Img", "img", "Culture"}
            For Each f As String In Directory.GetFiles(Path.Combine(source, name), "*", SearchOption.AllDirectories)
                Dim dest As String = Path.Combine(target, f.Substring(source.Length).TrimStart("/"c, "\"c))
                Directory.CreateDirectory(Path.GetDirectoryName(dest))
                File.Copy(f, dest, True)
            Next
        Next
        For Each f As String In Directory.GetFiles(source, "*.ini").Concat(Directory.GetFiles(source, "*.ico"))
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)), True)
        Next
    End Sub

    ''' <summary>Lets the forms run their timers, threads and invokes for a while.</summary>
    Public Sub Pump(ByVal milliseconds As Integer)
        Dim until As DateTime = DateTime.Now.AddMilliseconds(milliseconds)
        While DateTime.Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub
End Module
