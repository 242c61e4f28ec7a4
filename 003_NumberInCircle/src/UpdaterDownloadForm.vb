Imports System.ComponentModel
Imports System.IO
Imports System.Net

''' <summary>
''' Downloads the updater of the given version to mf.updaterPath. Once it is there,
''' updateAfterClose makes MainForm run it when the program closes. Cancel stops the download
''' and removes the part already written.
''' </summary>
Public Class UpdaterDownloadForm
    Inherits Form

    Private lblMsg As New Label
    Private pbDownload As New ProgressBar
    Private WithEvents btnCancel As New Button With {.Text = "取消"}
    ''' <summary>
    ''' WithEvents lets the progress and completion events reach the handlers below. WebClient
    ''' raises them through the synchronization context of the thread that started the download,
    ''' here the UI thread.
    ''' </summary>
    Private WithEvents client As New WebClient
    Private newestVersion As String

    Public Sub New(ByVal newestVersion As String)
        Me.newestVersion = newestVersion
        Text = "带圈编号 升级"
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(360, 116)
        lblMsg.Text = "正在下载 " & newestVersion & " 版升级程序……"
        lblMsg.SetBounds(12, 12, 336, 20)
        pbDownload.SetBounds(12, 40, 336, 22)
        btnCancel.SetBounds(268, 78, 80, 26)
        Controls.AddRange(New Control() {lblMsg, pbDownload, btnCancel})
    End Sub

    Private Sub UpdaterDownloadForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Icon = My.Resources.Resources.CircledNumber
        BackColor = Color.FromArgb(TAD.mf.FormColor)
        CenterToScreen()
    End Sub

    ''' <summary>
    ''' Starting in Shown rather than Load makes the window visible before the download begins.
    ''' </summary>
    Private Sub UpdaterDownloadForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The file name is built from the version given to the constructor. The download is
        ' written straight to updaterPath, replacing any file already there.
        Dim url As String = TAD.mf.urlHome & "/prod_nic/ch/download/NIC_Setup_" & newestVersion & ".exe"
        client.DownloadFileAsync(New Uri(url), TAD.mf.updaterPath)
    End Sub

    Private Sub client_DownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs) Handles client.DownloadProgressChanged
        ' ProgressPercentage runs from 0 to 100, matching the bar's default Maximum of 100.
        pbDownload.Value = e.ProgressPercentage
    End Sub

    Private Sub client_DownloadFileCompleted(sender As Object, e As AsyncCompletedEventArgs) Handles client.DownloadFileCompleted
        ' Both a cancel and a failure delete the partial file, so updaterPath is not left holding
        ' a half-written updater. Only a failure shows a message; a user cancel closes silently.
        If e.Cancelled OrElse Not IsNothing(e.Error) Then
            If File.Exists(TAD.mf.updaterPath) Then File.Delete(TAD.mf.updaterPath)
            If Not e.Cancelled Then
                TAD.mf.TadShowMsg(e.Error.Message, My.Resources.TadStrings.msgException, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            End If
        Else
            ' Only a finished download sets updateAfterClose. The form closes in every case.
            TAD.mf.updateAfterClose = True
            TAD.mf.TadShowMsg("升级程序已下载，退出带圈编号后开始升级。", My.Resources.TadStrings.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        End If
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' While the download runs, Cancel only requests cancellation; the completed handler then
        ' deletes the file and closes the form. When no download is running, Cancel closes the
        ' form directly.
        If client.IsBusy Then
            client.CancelAsync()
        Else
            Close()
        End If
    End Sub

    Private Sub UpdaterDownloadForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        client.Dispose()
    End Sub
End Class
