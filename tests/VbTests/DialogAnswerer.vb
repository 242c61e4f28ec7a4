' Answers the modal dialogs that a test's call opens on the test's own thread: a timer closes each
' one with the next answer and keeps its caption and message.
Public Class DialogAnswerer
    Implements IDisposable

    Public ReadOnly Texts As New List(Of String)
    Private ReadOnly answers As Queue(Of DialogResult)
    Private WithEvents timer As New Timer With {.Interval = 200}

    Public Sub New(ParamArray answers() As DialogResult)
        Me.answers = New Queue(Of DialogResult)(answers)
        timer.Start()
    End Sub

    Private Sub timer_Tick(sender As Object, e As EventArgs) Handles timer.Tick
        For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
            If Not f.Modal Then Continue For
            ' Mono's MessageBox keeps its message in a private field.
            Dim msg = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Texts.Add(f.Text + ": " + If(msg Is Nothing, "", CStr(msg.GetValue(f))))
            f.DialogResult = If(answers.Count > 0, answers.Dequeue(), DialogResult.Cancel)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class
