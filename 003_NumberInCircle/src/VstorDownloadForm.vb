Imports System.ComponentModel
Imports System.IO
Imports System.Net

''' <summary>
''' Downloads the VSTO runtime installer to mf.vstorInstPath and runs it (mf.RunVstorInst).
''' The form cannot be closed while the installer runs; its Exited handler sets vstorInstalled,
''' calls CompleteVstorInst and turns btnCancel into the OK button. Cancel before that sets
''' mf.vstorInstCancelled.
''' </summary>
Public Class VstorDownloadForm
    Inherits Form

    ''' <summary>
    ''' vstorInstalling is set once the installer is started and blocks closing in FormClosing.
    ''' Neither flag is ever cleared in this form.
    ''' </summary>
    Friend vstorInstalling As Boolean
    Friend vstorInstalled As Boolean
    Friend WithEvents btnCancel As New Button With {.Text = "取消"}
    Private lblMsg As New Label
    Private pbDownload As New ProgressBar
    Private WithEvents client As New WebClient

    Public Sub New()
        Text = "带圈编号 安装 VSTO 运行时"
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(360, 116)
        lblMsg.Text = "正在下载 VSTO 运行时……"
        lblMsg.SetBounds(12, 12, 336, 20)
        pbDownload.SetBounds(12, 40, 336, 22)
        btnCancel.SetBounds(268, 78, 80, 26)
        Controls.AddRange(New Control() {lblMsg, pbDownload, btnCancel})
    End Sub

    Friend Sub CompleteVstorInst()
        ' Filling the bar marks the end, whatever percentage the download last reported.
        pbDownload.Value = pbDownload.Maximum
        lblMsg.Text = "VSTO 运行时已安装。"
    End Sub

    Private Sub VstorDownloadForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Icon = My.Resources.Resources.CircledNumber
        BackColor = Color.FromArgb(TAD.mf.FormColor)
        CenterToScreen()
    End Sub

    Private Sub VstorDownloadForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The flag is reset at each start, so a cancel from an earlier attempt does not carry
        ' over.
        TAD.mf.vstorInstCancelled = False
        client.DownloadFileAsync(New Uri(TAD.mf.urlHome & "/prod_nic/download/vstor_redist.exe"), TAD.mf.vstorInstPath)
    End Sub

    Private Sub client_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs) Handles client.DownloadProgressChanged
        pbDownload.Value = e.ProgressPercentage
    End Sub

    Private Sub client_DownloadFileCompleted(sender As Object, e As AsyncCompletedEventArgs) Handles client.DownloadFileCompleted
        ' A cancel or a failure deletes the partial installer and sets vstorInstCancelled; only a
        ' failure shows its message. Close runs before vstorInstalling is ever set, so FormClosing
        ' lets it through.
        If e.Cancelled OrElse Not IsNothing(e.Error) Then
            If File.Exists(TAD.mf.vstorInstPath) Then File.Delete(TAD.mf.vstorInstPath)
            TAD.mf.vstorInstCancelled = True
            If Not e.Cancelled Then
                TAD.mf.TadShowMsg(e.Error.Message, My.Resources.TadStrings.msgException, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            End If
            Close()
            Exit Sub
        End If
        lblMsg.Text = "正在安装 VSTO 运行时……"
        ' Cancel is disabled and vstorInstalling is set before RunVstorInst. From then on, neither
        ' the button nor the title bar can close the form until the installer's Exited handler
        ' releases it.
        btnCancel.Enabled = False
        vstorInstalling = True
        TAD.mf.RunVstorInst()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' During the download, Cancel only requests cancellation, and the completed handler closes
        ' the form. Otherwise Cancel closes the form directly.
        If client.IsBusy Then
            client.CancelAsync()
        Else
            Close()
        End If
    End Sub

    Private Sub VstorDownloadForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The installer is still running; its Exited handler releases the form.
        If vstorInstalling Then e.Cancel = True
    End Sub

    Private Sub VstorDownloadForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Any close that happens before vstorInstalled is true, such as a cancel or a failed
        ' download, leaves vstorInstCancelled set for mf to read.
        If Not vstorInstalled Then TAD.mf.vstorInstCancelled = True
        client.Dispose()
    End Sub
End Class
