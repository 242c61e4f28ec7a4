''' <summary>
''' A modal-style settings and command dialog for inserting circled numbers, footnotes and endnotes
''' and for launching related sort and note commands, all carried out through members of TAD.mf. On
''' load it copies the saved TAD.mf.CircleNum values into its controls. The insert buttons read the
''' current control values and pass them on; the cursor, footnote and endnote inserts can then bump
''' the number by one. OK writes the controls back into CircleNum and calls
''' UpdateMruXmlFileCircleNum, while Cancel only closes, so unsaved edits are dropped. When
''' created4mRibbon is set, closing disposes the form and clears TAD.mf.cniForm.
''' </summary>
Public Class CircledNumInsForm

    ''' <summary>
    ''' Builds the caption by appending one of two version suffixes chosen by wpsVersion; IIf
    ''' evaluates both resource strings and returns Object, which the concatenation turns back into
    ''' text.
    ''' </summary>
    Friend Sub UpdateMyText()
        ' add version information ...
        Me.Text = My.Resources.TadStrings.textCircleNumber & IIf(TAD.mf.wpsVersion, _
            My.Resources.TadStrings.Ver4WPS, My.Resources.TadStrings.Ver4Word)
    End Sub

    ''' <summary>
    ''' Uses the same wpsVersion flag as the caption to choose the quick-scroll menu item's help
    ''' text, so the two stay consistent.
    ''' </summary>
    Friend Sub SetTooltip4Tsmis()
        If TAD.mf.wpsVersion Then
            tsmiQuickScrollDoc.ToolTipText = My.Resources.TadStrings.msgScrollDocumentHelpWPS
        Else
            tsmiQuickScrollDoc.ToolTipText = My.Resources.TadStrings.msgScrollDocumentHelpWord
        End If
    End Sub

    ''' <summary>
    ''' Despite its name this only hides the two circle-notes buttons, so their Click handlers can
    ''' fire only if something makes them visible again.
    ''' </summary>
    Friend Sub SetTooltip4Btns()
        btnCircleFootnotes.Visible = False
        btnCircleEndnotes.Visible = False
    End Sub

    Private Sub SetTooltip4Ctrls()
        ToolTip1.SetToolTip(chkSuperScript, My.Resources.TadStrings.tttChkSuperScript)
        ToolTip1.SetToolTip(chkAutoIncre, My.Resources.TadStrings.tttChkAutoIncre)
        ToolTip1.SetToolTip(chkNoNum, My.Resources.TadStrings.tttChkNoNum)
        ToolTip1.SetToolTip(chkSeqField, My.Resources.TadStrings.tttChkSeqField)
        ToolTip1.SetToolTip(txtSeqName, My.Resources.TadStrings.tttTxtSeqName)
        ToolTip1.SetToolTip(btnSortCircledNumFN, My.Resources.TadStrings.tttBtnSortFntCircledNum)
        ToolTip1.SetToolTip(btnSortCircledNumEN, My.Resources.TadStrings.tttBtnSortEntCircledNum)
        ToolTip1.SetToolTip(btnSortSeqNum, My.Resources.TadStrings.tttBtnSortSeqCircledNum)
        ToolTip1.SetToolTip(btnInsertCircledNum, My.Resources.TadStrings.tttBtnInsertCircledNum)
        ToolTip1.SetToolTip(btnInsertFootnote, My.Resources.TadStrings.tttBtnInsertFootnote)
        ToolTip1.SetToolTip(btnInsertEndnote, My.Resources.TadStrings.tttBtnInsertEndnote)
        ToolTip1.SetToolTip(btnNoteJump, My.Resources.TadStrings.tttBtnNoteJump)
        ToolTip1.SetToolTip(btnToggleFieldCodes, My.Resources.TadStrings.tttBtnToggleFieldCodes)
        ToolTip1.SetToolTip(btnDelNote, My.Resources.TadStrings.tttBtnDelNote)
        ' The two Friend helpers run last, after the tooltip assignments.
        SetTooltip4Btns()
        SetTooltip4Tsmis()
    End Sub

    Private Sub InitCtrls()
        ' Outside the ribbon case, cmsCNI becomes btnOptions' context menu, so right-clicking the
        ' button opens the quick-scroll menu.
        If Not TAD.mf.created4mRibbon Then
            ' a simple btnOptions instead of SplitBtn in Ribbon case
            btnOptions.ContextMenuStrip = cmsCNI
        End If

        UpdateMyText()
        SetTooltip4Ctrls()
        ' Need to load saved values into the controls
        With TAD.mf.CircleNum
            nudNumber.Value = .num
            chkSuperScript.Checked = .superScript
            chkAutoIncre.Checked = .autoIncre
            chkNoNum.Checked = .noNum
            chkSeqField.Checked = .seqField
            txtSeqName.Text = .seqName
        End With
        nudNumber.Focus()
    End Sub
    ''' <summary>
    ''' Caps the number at 999: 998 becomes 999, while 999 is left unchanged rather than wrapping.
    ''' </summary>
    Private Sub IncreNum()
        Dim num As Integer = Convert.ToInt32(nudNumber.Value)
        If num < 999 Then
            num += 1
            nudNumber.Value = Decimal.Parse(num.ToString)
        End If
    End Sub

    Private Sub CircledNumInsForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Dispose and clean out "empty space" in mf space or
        ' reset its pointer to nothing.
        With TAD.mf
            ' Only a ribbon-created instance is disposed, and cniForm is cleared so it no longer
            ' refers to a disposed form; otherwise the instance is kept.
            If .created4mRibbon Then
                Me.Dispose()
                .cniForm = Nothing
            End If
        End With
    End Sub

    Private Sub CircledNumInsForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Icon = My.Resources.CircledNumber
        ' background color
        BackColor = Color.FromArgb(TAD.mf.FormColor)
        ' TopMost keeps the dialog above the document window while the user works in it; InitCtrls
        ' runs last so the title, tooltips and saved values are applied after the colours.
        TopMost = True
        CenterToScreen()
        InitCtrls()
    End Sub

    Private Sub btnInsertCircledNum_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInsertCircledNum.Click
        ' in case user clicks on btnInsertCircleNum on the
        ' dialog while there is no doc opened.
        If Not TAD.mf.IsWdObjActive Then
            Exit Sub
        End If
        ' Convert.ToInt32 rounds a Decimal to the nearest integer, with halves going to the even
        ' neighbour.
        Dim num As Integer = Convert.ToInt32(nudNumber.Value)
        If Not TAD.mf.CheckValid4CircledNumInsertion(num) Then
            Exit Sub
        End If

        ' Options are captured before branching because each insertion path takes a different
        ' subset of them.
        Dim bSup As Boolean = chkSuperScript.Checked
        Dim noNum As Boolean = chkNoNum.Checked
        Dim seqField As Boolean = chkSeqField.Checked
        Dim seqName As String = txtSeqName.Text.Trim  ' SeqName

        With TAD.mf
            ' Three cases: several paragraphs use the batch insert, which ignores the
            ' sequence-field options; a collapsed caret inserts with every option and may
            ' auto-increment; any other selection is wrapped in a circle without changing the
            ' number.
            If .IsMultiParasSelected Then
                .BatchInsertCircledNumWrapper(num, bSup, noNum)
            ElseIf .IsSelCollapsed Then
                ' Cursor point insertion
                .InsertCircledNumWrapper(num, bSup, noNum, seqField, seqName)
                If chkAutoIncre.Checked Then
                    IncreNum()
                End If
            Else
                .InsertCircleWithSelWrapper(num, bSup, True)
            End If
        End With
    End Sub

    Private Sub btnOptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOptions.Click
        Dim frmCNO As New CircledNumberForm()
        ' Shown modally with this form as owner, then handed to DisposeFormAndEmptySpace once it
        ' closes.
        frmCNO.ShowDialog(Me)
        TAD.mf.DisposeFormAndEmptySpace(frmCNO)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
    '
    ' 20140112
    Private Sub btnSortCircledNumFN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSortCircledNumFN.Click
        With TAD.mf
            ' Runs only when Registered or RegWhileTryIt is set; otherwise a message box appears,
            ' with its caption chosen by wpsVersion.
            If Not .Registered AndAlso Not .RegWhileTryIt Then
                Dim tmpStr As Object = IIf(.wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
                .TadShowMsg(My.Resources.TadStrings.msgFunctionActiveAfterRegistered, tmpStr, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Nothing)
                Exit Sub
            End If

            ' True selects the footnote variant. The sort is committed only on an OK result, and
            ' the form is disposed whatever the result.
            .cnsForm = New CircledNumSortForm(True)  ' launch the FntCnsFrm with a showDialog()
            If System.Windows.Forms.DialogResult.OK = .TadShowDialog(.cnsForm, Me, True) Then
                TAD.mf.CommitSortFntCircledNumbers()
            End If
            .DisposeFormAndEmptySpace(.cnsForm)
        End With
    End Sub
    ' 20140112
    Private Sub btnSortCircledNumEN_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSortCircledNumEN.Click
        With TAD.mf
            If Not .Registered AndAlso Not .RegWhileTryIt Then
                Dim tmpStr As Object = IIf(.wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
                .TadShowMsg(My.Resources.TadStrings.msgFunctionActiveAfterRegistered, tmpStr, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Nothing)
                Exit Sub
            End If

            ' False selects the endnote variant; otherwise this follows the footnote sort exactly.
            .cnsForm = New CircledNumSortForm(False)  ' launch the EntCnsFrm with a showDialog()
            If System.Windows.Forms.DialogResult.OK = .TadShowDialog(.cnsForm, Me, True) Then
                TAD.mf.CommitSortEntCircledNumbers()
            End If
            .DisposeFormAndEmptySpace(.cnsForm)
        End With
    End Sub

    Private Sub btnCircleFootnotes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCircleFootnotes.Click
        TAD.mf.CommitCircleFootnotes()
    End Sub

    ' 20091025
    Private Sub btnDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDefault.Click
        ' Only resets the controls; nothing is stored until OK is pressed. "CirNum" matches the
        ' fallback used in txtSeqName_TextChanged.
        nudNumber.Value = 1
        chkSuperScript.Checked = False
        chkAutoIncre.Checked = True
        chkNoNum.Checked = False
        chkSeqField.Checked = False  ' Seq field insertion
        txtSeqName.Text = "CirNum"
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        With TAD.mf.CircleNum
            ' The Decimal from nudNumber is implicitly narrowed into num here; the saved settings
            ' are then written to the MRU file before closing.
            .num = nudNumber.Value
            .superScript = chkSuperScript.Checked
            .autoIncre = chkAutoIncre.Checked
            .noNum = chkNoNum.Checked
            .seqField = chkSeqField.Checked
            .seqName = txtSeqName.Text.Trim
        End With

        TAD.mf.UpdateMruXmlFileCircleNum(TAD.mf.CircleNum)
        Me.Close()
    End Sub

    Private Sub txtSeqName_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSeqName.TextChanged
        ' Only an exactly empty string is replaced, so the box can never be left blank; the
        ' callers trim the text themselves.
        If txtSeqName.Text = "" Then
            txtSeqName.Text = "CirNum"
        End If
    End Sub

    Private Sub chkSeqField_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles chkSeqField.CheckedChanged
        ' The sequence name is editable only while sequence-field insertion is checked.
        If chkSeqField.Checked Then
            txtSeqName.Enabled = True
        Else
            txtSeqName.Enabled = False
        End If
    End Sub

    Private Sub btnSortSeqNum_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSortSeqNum.Click
        With TAD.mf
            ' The trimmed name goes into CircleNum before sorting, so the stored setting changes
            ' in memory even if the dialog is later cancelled, though it is not written to the MRU
            ' file.
            .CircleNum.seqName = txtSeqName.Text.Trim
            .CommitSortSeqCircledNumbers()
        End With
    End Sub

    Private Sub btnInsertFootnote_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnInsertFootnote.Click
        Dim num As Integer = Convert.ToInt32(nudNumber.Value)

        ' Unlike the circled-number insert, this does no IsWdObjActive check first, and
        ' auto-increment follows the call regardless of its outcome.
        TAD.mf.CommitInsertFootNote(num)
        If chkAutoIncre.Checked Then
            IncreNum()
        End If
    End Sub

    Private Sub btnInsertEndnote_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnInsertEndnote.Click
        Dim num As Integer = Convert.ToInt32(nudNumber.Value)

        ' Mirrors the footnote handler, using the endnote commit.
        TAD.mf.CommitInsertEndNote(num)
        If chkAutoIncre.Checked Then
            IncreNum()
        End If
    End Sub

    Private Sub btnToggleFieldCodes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnToggleFieldCodes.Click
        TAD.mf.CommitToggleFieldCodes()
    End Sub

    Private Sub btnCircleEndnotes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCircleEndnotes.Click
        TAD.mf.CommitCircleEndnotes()
    End Sub

    Private Sub cmsCNI_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles cmsCNI.Opening
        ' The check mark is refreshed from QuickScrollDoc each time the menu opens, so it reflects
        ' changes made elsewhere.
        If TAD.mf.QuickScrollDoc Then
            tsmiQuickScrollDoc.Checked = True
        Else
            tsmiQuickScrollDoc.Checked = False
        End If
    End Sub

    ''' <summary>
    ''' Only the flag is flipped; the menu's check mark catches up the next time cmsCNI opens.
    ''' </summary>
    Private Sub tsmiQuickScrollDoc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmiQuickScrollDoc.Click
        ' toggle ..
        TAD.mf.QuickScrollDoc = Not TAD.mf.QuickScrollDoc
    End Sub

    Private Sub btnNoteJump_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNoteJump.Click
        TAD.mf.CommitNoteJump()
    End Sub

    Private Sub btnDelNote_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDelNote.Click
        TAD.mf.CommitNoteDel()
    End Sub
End Class
