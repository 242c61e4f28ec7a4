''' <summary>
''' Shows and edits the circled-number insertion settings held in TAD.mf.CircleNum, copying them
''' into the controls on load and writing each control change straight back into that shared object.
''' No OK step exists: every edit is already applied, so Cancel only closes the form. A load flag
''' keeps the number and auto-increment handlers from writing back while the controls are being
''' filled. On close the form disposes itself and clears TAD.mf.cnoForm, the reference TAD.mf holds
''' to it.
''' </summary>
Public Class CircledNumOptionsForm
    ''' <summary>
    ''' Set to True only at the end of Load, so the guarded handlers ignore the change events raised
    ''' when InitCtrls fills the controls.
    ''' </summary>
    Dim isFormLoaded As Boolean = False
    ''' <summary>
    ''' Copies each stored setting into its control; the unguarded change handlers then write the
    ''' same value back.
    ''' </summary>
    Private Sub InitCtrls()
        SetTooltip4Ctrls()
        With TAD.mf.CircleNum
            nudNumber.Value = .num
            chkSuperScript.Checked = .superScript
            chkAutoIncre.Checked = .autoIncre
            chkNoNum.Checked = .noNum
            chkSeqField.Checked = .seqField
            txtSeqName.Text = .seqName
        End With
    End Sub
    Private Sub SetTooltip4Ctrls()
        ToolTip1.SetToolTip(chkSuperScript, My.Resources.TadStrings.tttChkSuperScript)
        ToolTip1.SetToolTip(chkAutoIncre, My.Resources.TadStrings.tttChkAutoIncre)
        ToolTip1.SetToolTip(chkNoNum, My.Resources.TadStrings.tttChkNoNum)
        ToolTip1.SetToolTip(chkSeqField, My.Resources.TadStrings.tttChkSeqField)
        ToolTip1.SetToolTip(txtSeqName, My.Resources.TadStrings.tttTxtSeqName)
    End Sub
    Private Sub CircledNumOptionsForm_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        With TAD.mf
            ' Clearing cnoForm after disposing leaves TAD.mf with no reference to the closed form,
            ' so later code is left to create a new instance rather than reuse a disposed one.
            Me.Dispose()
            .cnoForm = Nothing
        End With
    End Sub

    Private Sub CircledNumOptionsForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Text &= IIf(TAD.mf.wpsVersion, My.Resources.TadStrings.Ver4WPS, My.Resources.TadStrings.Ver4Word)
        Me.Icon = My.Resources.Resources.CircledNumber
        Me.BackColor = Color.FromArgb(TAD.mf.FormColor)
        Me.TopMost = True
        Me.CenterToScreen()
        Call InitCtrls()
        isFormLoaded = True
    End Sub

    ''' <summary>
    ''' Sets only the controls; because isFormLoaded is True by now, their change handlers copy
    ''' these defaults into TAD.mf.CircleNum at once.
    ''' </summary>
    Private Sub btnDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefault.Click
        Me.nudNumber.Value = 1
        Me.chkSuperScript.Checked = False
        Me.chkAutoIncre.Checked = True
        Me.chkNoNum.Checked = False
        Me.chkSeqField.Checked = False
        Me.txtSeqName.Text = "CirNum"
    End Sub

    ''' <summary>
    ''' Changes made while the form was open are not rolled back here, since each handler has
    ''' already stored them.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub nudNumber_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudNumber.ValueChanged
        If isFormLoaded Then TAD.mf.CircleNum.num = Me.nudNumber.Value
    End Sub

    Private Sub chkSuperScript_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSuperScript.CheckedChanged
        TAD.mf.CircleNum.superScript = Me.chkSuperScript.Checked
    End Sub

    Private Sub chkAutoIncre_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAutoIncre.CheckedChanged
        If isFormLoaded Then TAD.mf.CircleNum.autoIncre = Me.chkAutoIncre.Checked
    End Sub

    Private Sub chkNoNum_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkNoNum.CheckedChanged
        TAD.mf.CircleNum.noNum = Me.chkNoNum.Checked
    End Sub

    Private Sub chkSeqField_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSeqField.CheckedChanged
        TAD.mf.CircleNum.seqField = Me.chkSeqField.Checked
        ' The sequence name box is usable only while sequence fields are chosen.
        If Me.chkSeqField.Checked = True Then
            Me.txtSeqName.Enabled = True
        Else
            Me.txtSeqName.Enabled = False
        End If
    End Sub

    Private Sub txtSeqName_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtSeqName.TextChanged
        ' Stores the name without leading or trailing spaces, so " CirNum " is saved as "CirNum".
        TAD.mf.CircleNum.seqName = Me.txtSeqName.Text.Trim
    End Sub
End Class
