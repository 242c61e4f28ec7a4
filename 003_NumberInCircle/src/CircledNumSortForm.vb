''' <summary>
''' Collects the start number, range, restart rule and batch-removal choice for sorting footnotes or
''' endnotes, with the note type fixed by the constructor argument. The Load handler fills the range
''' list and restores the previous choices from a shared array. FormClosing saves the current
''' choices back to that array whichever way the form closes. Only OK copies them into TAD.mf and
''' sets DialogResult to OK.
''' </summary>
Public Class CircledNumSortForm
    ''' <summary>
    ''' Shared by every instance, so the last choices carry over to the next form in the same
    ''' process. Restart values are 0 continuous, 1 section and 2 page; removal is stored as CInt of
    ''' a Boolean, so it is either 0 or -1.
    ''' </summary>
    Private Shared cnsFormMru() As Integer = {1, 0, 0, 0} '-- (1) startnum, (2) sort range, (3) restart rule, (4) rmv cirbatch
    Private Sub InitCtrls()
        Call LoadCombos()
        Me.nudStartNum.Value = cnsFormMru(0)
        Me.cboSortRangeType.SelectedIndex = cnsFormMru(1)
        ' Restart by page is offered only for footnotes.
        If Me.fnSort Then
            Me.rdoRestartPage.Visible = True
            If cnsFormMru(2) = 0 Then
                Me.rdoRestartContinuous.Checked = True
            ElseIf cnsFormMru(2) = 1 Then
                Me.rdoRestartSection.Checked = True
            Else
                Me.rdoRestartPage.Checked = True
            End If
        Else
            Me.rdoRestartPage.Visible = False
            ' For endnotes a saved page rule (2) has no visible button, so it falls back to
            ' continuous.
            If cnsFormMru(2) = 1 Then
                Me.rdoRestartSection.Checked = True
            Else
                Me.rdoRestartContinuous.Checked = True
            End If
        End If
        ' Tests non-zero because a checked box was saved as CInt(True), which is -1 in VB.
        If cnsFormMru(3) <> 0 Then
            Me.chkRemoveCirclesInBatch.Checked = True
        Else
            Me.chkRemoveCirclesInBatch.Checked = False
        End If
    End Sub
    Private Sub LoadCombos()
        Dim document, section, selection As Object
        Dim noteName As Object
        ' The item order sets the index stored in rngType4Sorting: 0 whole document, 1 current
        ' section, 2 selection, each label ending with the note name.
        noteName = IIf(Me.fnSort, My.Resources.TadStrings.txtFootNote, My.Resources.TadStrings.txtEndNote)
        document = My.Resources.TadStrings.txtDocument & noteName
        section = My.Resources.TadStrings.txtSection & noteName
        selection = My.Resources.TadStrings.txtSelected & noteName
        With Me.cboSortRangeType.Items
            .AddRange(New Object() {document, section, selection})
        End With
    End Sub

    Dim fnSort As Boolean
    ''' <summary>
    ''' fnSort has to be set here because Load, InitCtrls and LoadCombos read it.
    ''' </summary>
    Public Sub New(ByVal fnSort As Boolean)
        Me.InitializeComponent()
        Me.fnSort = fnSort
    End Sub
    ''' <summary>
    ''' Runs on OK, Cancel and the close box alike, so the shared array always holds the last values
    ''' shown.
    ''' </summary>
    Private Sub CircledNumSortForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        cnsFormMru(0) = Convert.ToInt32(Me.nudStartNum.Value)
        cnsFormMru(1) = Me.cboSortRangeType.SelectedIndex
        If Me.rdoRestartContinuous.Checked Then
            cnsFormMru(2) = 0
        ElseIf Me.rdoRestartSection.Checked Then
            cnsFormMru(2) = 1
        Else
            cnsFormMru(2) = 2
        End If
        cnsFormMru(3) = CInt(Me.chkRemoveCirclesInBatch.Checked)
    End Sub
    Private Sub CircledNumSortForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Me.Text &= IIf(TAD.mf.wpsVersion, My.Resources.TadStrings.Ver4WPS, My.Resources.TadStrings.Ver4Word)
        ' Puts the note type in front of the title that already ends with the platform suffix.
        Me.Text = IIf(fnSort, My.Resources.TadStrings.txtFootNote, My.Resources.TadStrings.txtEndNote) & Me.Text
        Me.Icon = My.Resources.Resources.CircledNumber
        Me.BackColor = Color.FromArgb(TAD.mf.FormColor)
        Me.TopMost = True
        Me.CenterToParent()
        Call InitCtrls()
    End Sub

    ''' <summary>
    ''' Anything other than continuous or section, including the hidden page button for endnotes,
    ''' maps to RestartPage.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        With TAD.mf
            If Me.rdoRestartContinuous.Checked Then
                .numRule4Sorting = TAD.NumberingRule.RestartContinuous
            ElseIf Me.rdoRestartSection.Checked Then
                .numRule4Sorting = TAD.NumberingRule.RestartSection
            Else
                .numRule4Sorting = TAD.NumberingRule.RestartPage
            End If
            .removeCirclesInBatch = Me.chkRemoveCirclesInBatch.Checked
            .startNum4Sorting = Convert.ToInt32(Me.nudStartNum.Value)
            .rngType4Sorting = Me.cboSortRangeType.SelectedIndex
        End With
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub nudStartNum_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles nudStartNum.ValueChanged
        Dim start As Integer = Convert.ToInt32(Me.nudStartNum.Value)
        ' Restarting only makes sense when counting starts from 1. For example, a value of 5
        ' forces continuous numbering and disables both restart buttons until the value returns to
        ' 1.
        If start = 1 Then
            Me.rdoRestartPage.Enabled = True
            Me.rdoRestartSection.Enabled = True
        Else
            Me.rdoRestartContinuous.Checked = True
            Me.rdoRestartPage.Enabled = False
            Me.rdoRestartSection.Enabled = False
        End If
    End Sub
End Class
