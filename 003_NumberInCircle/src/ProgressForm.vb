''' <summary>
''' Progress window of the longer runs: the message above a bar of max steps. IncrePrgs moves the
''' bar one step. With useTimer a timer moves it, for work that counts no steps; with useWrapper
''' a step past the end starts the bar again from zero, otherwise it stays full.
''' </summary>
Public Class ProgressForm
    Inherits Form

    Private lblMsg As New Label
    Private pbPrgs As New ProgressBar
    Private WithEvents timerPrgs As New Timer
    Private useWrapper As Boolean

    Public Sub New(ByVal msg As String, ByVal caption As String, ByVal max As Integer, ByVal useTimer As Boolean, ByVal useWrapper As Boolean)
        Me.useWrapper = useWrapper
        Text = caption
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(360, 84)
        lblMsg.SetBounds(12, 10, 336, 30)
        lblMsg.Text = msg
        pbPrgs.SetBounds(12, 46, 336, 24)
        pbPrgs.Maximum = Math.Max(max, 1)
        Controls.AddRange(New Control() {lblMsg, pbPrgs})
        If useTimer Then
            ' The timer's steps always start again at the end.
            Me.useWrapper = True
            timerPrgs.Interval = 200
            timerPrgs.Start()
        End If
    End Sub

    Friend Sub IncrePrgs()
        If pbPrgs.Value < pbPrgs.Maximum Then
            pbPrgs.Value += 1
        ElseIf useWrapper Then
            pbPrgs.Value = 0
        End If
        ' The caller keeps the UI thread busy, so the bar is painted now.
        pbPrgs.Update()
    End Sub

    Private Sub timerPrgs_Tick(sender As Object, e As EventArgs) Handles timerPrgs.Tick
        IncrePrgs()
    End Sub

    Private Sub ProgressForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Icon = My.Resources.Resources.CircledNumber
        BackColor = Color.FromArgb(TAD.mf.FormColor)
    End Sub

    Private Sub ProgressForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        timerPrgs.Dispose()
    End Sub
End Class
