Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Answers the modal windows that a job opens while the test's click runs: each message box is
''' recorded ("caption: text") and closed with Answer; any other modal form is handed to OnForm,
''' which fills it in and clicks as a user would.
''' </summary>
Public Class DialogWatcher
    Implements IDisposable

    Public ReadOnly Messages As New List(Of String)
    Public Answer As DialogResult = DialogResult.OK
    Public OnForm As Action(Of Form)
    Private ReadOnly seen As New HashSet(Of Form)
    Private WithEvents timer As New Timer With {.Interval = 100}

    Public Sub New(Optional ByVal onForm As Action(Of Form) = Nothing)
        Me.OnForm = onForm
        timer.Start()
    End Sub

    Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs) Handles timer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If Not f.Visible OrElse seen.Contains(f) Then Continue For
            If f.GetType().Name = "MessageBoxForm" Then
                seen.Add(f)
                Dim text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(f)
                Messages.Add(f.Text & ": " & CStr(text))
                f.DialogResult = Answer
            ElseIf f.Modal AndAlso OnForm IsNot Nothing Then
                seen.Add(f)
                ' Run outside the tick, so that the timer goes on answering what this opens.
                Dim form As Form = f
                f.BeginInvoke(New MethodInvoker(Sub() OnForm(form)))
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
