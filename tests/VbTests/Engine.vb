' The engine as the add-in builds it: a stand-in Word holding one document (one paragraph a line) and a
' MainForm made by its ribbon constructor, with its own settings folder. Routines behind the licence gate
' are reached by name; Registered and TryIt are left alone.
Public Class Engine
    Public ReadOnly App As New Word.Application()
    ' A folder of its own inside one of its own: Mru carries over the settings of the newest settings
    ' file found beside its folder (an earlier install), which would be another engine's.
    Public ReadOnly MruDir As String = Path.Combine(Path.GetTempPath(), "nic" + Guid.NewGuid().ToString("N"), "mru")
    Public ReadOnly Form As MainForm

    Public Sub New(ParamArray paras() As String)
        App.Documents.Add().Content.Text = String.Join(vbCr, paras)
        Form = New MainForm(AppDomain.CurrentDomain.BaseDirectory, MruDir, False, App, Nothing)
        Form.PrepareAddin()
    End Sub

    Public ReadOnly Property Doc As Word.Document
        Get
            Return App.ActiveDocument
        End Get
    End Property

    Public Function [Call](name As String, ParamArray args() As Object) As Object
        Dim m = GetType(MainForm).GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).First(
            Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length)
        Try
            Return m.Invoke(Form, args)
        Catch ex As TargetInvocationException
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Return Nothing
        End Try
    End Function

    Public Sub Caret(pos As Integer)
        Doc.Range(pos, pos).Select()
    End Sub
End Class
