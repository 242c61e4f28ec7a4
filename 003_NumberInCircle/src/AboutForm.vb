''' <summary>
''' Product version, registration status and expiry date. RegistrationTrialForm rewrites the two
''' labels when the user registers while this form is open.
''' </summary>
Public Class AboutForm
    Inherits Form

    ''' <summary>
    ''' Friend fields, unlike the local labels below, so that code holding this instance can change
    ''' their Text after construction; the constructor only sets the starting values.
    ''' </summary>
    Friend lblRegStatus As New Label
    Friend lblExpireDate As New Label

    Public Sub New(ByVal expireDate As String)
        Text = "关于 带圈编号"
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        ClientSize = New Size(300, 140)
        With TAD.mf
            ' Being registered, or having registered during the trial, both show the registered
            ' text. The trial text shows only when neither flag is set. Anything else shows as
            ' unregistered.
            If .Registered OrElse .RegWhileTryIt Then
                lblRegStatus.Text = My.Resources.TadStrings.strStatusReged
            ElseIf .TryIt Then
                lblRegStatus.Text = "试用"
            Else
                lblRegStatus.Text = "未注册"
            End If
        End With
        ' The expiry text is shown exactly as the caller passes it; this form neither computes nor
        ' formats it.
        lblExpireDate.Text = expireDate
        Dim lblVersion As New Label With {.Text = "版本：" & TAD.mf.GetProdVer()}
        Dim lblStatus As New Label With {.Text = "状态："}
        Dim lblExpire As New Label With {.Text = "到期："}
        Dim btnOK As New Button With {.Text = "确定", .DialogResult = Windows.Forms.DialogResult.OK}
        lblVersion.SetBounds(20, 16, 260, 20)
        lblStatus.SetBounds(20, 44, 70, 20)
        lblRegStatus.SetBounds(90, 44, 190, 20)
        lblExpire.SetBounds(20, 72, 70, 20)
        lblExpireDate.SetBounds(90, 72, 190, 20)
        btnOK.SetBounds(110, 104, 80, 26)
        AcceptButton = btnOK
        Controls.AddRange(New Control() {lblVersion, lblStatus, lblRegStatus, lblExpire, lblExpireDate, btnOK})
    End Sub

    Private Sub AboutForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Icon = My.Resources.Resources.CircledNumber
        ' FormColor is an ARGB integer, so this dialog takes on the main form's background colour.
        BackColor = Color.FromArgb(TAD.mf.FormColor)
        CenterToScreen()
    End Sub
End Class
