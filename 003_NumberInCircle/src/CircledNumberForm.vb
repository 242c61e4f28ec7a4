''' <summary>
''' Shows and edits the circled-number look of the current template setup: the ThesisFootNotes
''' fields that the FillParams4CircledNum* routines read. OK stores them into
''' ThesisTemplateSetups(CurTemplateSetupID), Cancel leaves them as they were; UpdateMru saves
''' them with the other settings.
''' </summary>
Public Class CircledNumberForm
    Inherits Form

    ''' <summary>
    ''' Four columns: each AddRow call fills one row with two label-and-control pairs. AutoSize
    ''' here, together with the form's GrowAndShrink, makes the dialog fit the table.
    ''' </summary>
    Private tlp As New TableLayoutPanel With {.ColumnCount = 4, .AutoSize = True, .Location = New Point(10, 10)}
    Private cboFontName As New ComboBox
    Private cboFontSizeNormal As New ComboBox
    Private cboFontSizeFootnote As New ComboBox
    Private chkSuperScriptNormal As New CheckBox
    Private chkSuperScriptFootnote As New CheckBox
    Private chkSuperScriptLoc As New CheckBox
    Private WithEvents btnCircleColor As New Button
    Private WithEvents btnNumberColor As New Button
    ''' <summary>
    ''' Offsets range from -50 to 50 and shrink amounts from 0 to 50, in 0.5 steps. A stored value
    ''' outside its range makes setting NumericUpDown.Value in Load throw.
    ''' </summary>
    Private nudMoveRight As NumericUpDown = NewNud(-50, 50)
    Private nudMoveDown As NumericUpDown = NewNud(-50, 50)
    Private nudShrinkCircle As NumericUpDown = NewNud(0, 50)
    Private nudShrink2Digits As NumericUpDown = NewNud(0, 50)
    Private nudShrink3Digits As NumericUpDown = NewNud(0, 50)
    Private chkInverse As New CheckBox
    Private chkLargeCircle As New CheckBox
    Private chkLongCircle As New CheckBox
    Private chkDoubleCircle As New CheckBox
    Private chkFillTens As New CheckBox
    Private chkFillHundreds As New CheckBox
    Private chkBoldCircle As New CheckBox
    Private chkBoldNormal As New CheckBox
    ''' <summary>
    ''' OK has no DialogResult of its own. Its Click handler writes every field first and then sets
    ''' the form's DialogResult, which closes the modal dialog.
    ''' </summary>
    Private WithEvents btnOK As New Button With {.Text = "确定"}
    ''' <summary>
    ''' Cancel closes the dialog through its DialogResult and never touches thesisFootNotes, so all
    ''' edits are dropped.
    ''' </summary>
    Private btnCancel As New Button With {.Text = "取消", .DialogResult = Windows.Forms.DialogResult.Cancel}

    Public Sub New()
        Text = "带圈编号 样式设置"
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        AutoSize = True
        AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        AddRow("字体", cboFontName, "圈颜色", btnCircleColor)
        AddRow("正文字号", cboFontSizeNormal, "数字颜色", btnNumberColor)
        AddRow("脚注字号", cboFontSizeFootnote, "数字右移", nudMoveRight)
        AddRow("正文上标", chkSuperScriptNormal, "数字下移", nudMoveDown)
        AddRow("脚注上标", chkSuperScriptFootnote, "圈缩小", nudShrinkCircle)
        AddRow("上标位置偏上", chkSuperScriptLoc, "两位数缩小", nudShrink2Digits)
        AddRow("反色", chkInverse, "三位数缩小", nudShrink3Digits)
        AddRow("大圈", chkLargeCircle, "长圈", chkLongCircle)
        AddRow("双圈", chkDoubleCircle, "粗圈", chkBoldCircle)
        AddRow("十位补零", chkFillTens, "百位补零", chkFillHundreds)
        Dim pnlButtons As New FlowLayoutPanel With {.AutoSize = True}
        pnlButtons.Controls.AddRange(New Control() {btnOK, btnCancel})
        ' The last row's second slot holds the OK/Cancel panel with an empty label, because the
        ' table needs four cells in every row.
        AddRow("数字加粗", chkBoldNormal, "", pnlButtons)
        AcceptButton = btnOK
        CancelButton = btnCancel
        Controls.Add(tlp)
    End Sub

    Private Shared Function NewNud(ByVal min As Integer, ByVal max As Integer) As NumericUpDown
        ' One decimal place with a Decimal increment of 0.5 lets values such as 1.5 be shown and
        ' stepped to.
        Return New NumericUpDown With {.Minimum = min, .Maximum = max, .DecimalPlaces = 1, .Increment = 0.5D}
    End Function

    ''' <summary>
    ''' Controls are added in order, and with ColumnCount 4 the table starts a new row after every
    ''' fourth control. Each call must therefore add exactly four, or later rows shift.
    ''' </summary>
    Private Sub AddRow(ByVal text1 As String, ByVal ctl1 As Control, ByVal text2 As String, ByVal ctl2 As Control)
        tlp.Controls.Add(New Label With {.Text = text1, .AutoSize = True, .Anchor = AnchorStyles.Left})
        tlp.Controls.Add(ctl1)
        tlp.Controls.Add(New Label With {.Text = text2, .AutoSize = True, .Anchor = AnchorStyles.Left})
        tlp.Controls.Add(ctl2)
    End Sub

    Private Sub CircledNumberForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Icon = My.Resources.Resources.CircledNumber
        BackColor = Color.FromArgb(TAD.mf.FormColor)
        ' TopMost keeps the dialog above other windows while it is open.
        TopMost = True
        CenterToScreen()
        With TAD.mf
            ' The editor's font list is there once the drawer or the add-in has been prepared.
            If Not IsNothing(.ArrFontNames) Then cboFontName.Items.AddRange(.GetFontNamesAsArray())
            ' The size lists are always filled, but the font list only when ArrFontNames exists.
            ' An empty font list still shows, and keeps, the stored name as text.
            cboFontSizeNormal.Items.AddRange(.GetFontSizesAsArray())
            cboFontSizeFootnote.Items.AddRange(.GetFontSizesAsArray())
        End With
        With TAD.mf.GetCurTS().thesisFootNotes
            ' Font name and sizes are set as Text, not picked from the lists, so a stored value
            ' missing from a list still shows and round-trips unchanged.
            cboFontName.Text = .fontName
            cboFontSizeNormal.Text = .fontSizeNormal
            cboFontSizeFootnote.Text = .fontSizeFootnote
            chkSuperScriptNormal.Checked = .superScriptNormal
            chkSuperScriptFootnote.Checked = .superScriptFootnote
            ' superScriptLoc is numeric: any non-zero value ticks the box, and OK writes back only
            ' 1 or 0. For example, a stored 2 becomes 1 after OK.
            chkSuperScriptLoc.Checked = .superScriptLoc <> 0
            ' Colours are kept as ARGB integers. FromArgb here and ToArgb in OK round-trip them,
            ' alpha included.
            btnCircleColor.BackColor = Color.FromArgb(.circleColor)
            btnNumberColor.BackColor = Color.FromArgb(.numberColor)
            nudMoveRight.Value = .moveRight
            nudMoveDown.Value = .moveDown
            nudShrinkCircle.Value = .shrinkCircle
            nudShrink2Digits.Value = .shrink2Digits
            nudShrink3Digits.Value = .shrink3Digits
            chkInverse.Checked = .inverse
            chkLargeCircle.Checked = .largeCircle
            chkLongCircle.Checked = .longCircle
            chkDoubleCircle.Checked = .doubleCircle
            chkFillTens.Checked = .fillTens
            chkFillHundreds.Checked = .fillHundreds
            chkBoldCircle.Checked = .boldCircle
            chkBoldNormal.Checked = .boldNormal
        End With
    End Sub

    Private Sub btnColor_Click(sender As Object, e As EventArgs) Handles btnCircleColor.Click, btnNumberColor.Click
        ' One handler serves both colour buttons. The clicked button's BackColor is both the
        ' dialog's starting colour and where the choice waits until OK.
        Dim btn As Button = CType(sender, Button)
        Using dlg As New ColorDialog With {.Color = btn.BackColor}
            ' Cancelling the colour dialog leaves the button's colour as it was.
            If dlg.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then btn.BackColor = dlg.Color
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Writes straight into the current template setup's thesisFootNotes, the same object Load
        ' read from. Nothing is stored until this handler runs.
        With TAD.mf.GetCurTS().thesisFootNotes
            ' The text is trimmed, so a name or size typed with spaces around it is stored without
            ' them. An empty box stores an empty string.
            .fontName = cboFontName.Text.Trim
            .fontSizeNormal = cboFontSizeNormal.Text.Trim
            .fontSizeFootnote = cboFontSizeFootnote.Text.Trim
            .superScriptNormal = chkSuperScriptNormal.Checked
            .superScriptFootnote = chkSuperScriptFootnote.Checked
            .superScriptLoc = IIf(chkSuperScriptLoc.Checked, 1, 0)
            .circleColor = btnCircleColor.BackColor.ToArgb
            .numberColor = btnNumberColor.BackColor.ToArgb
            ' These values come from the spinners, so they are already within each spinner's
            ' range.
            .moveRight = nudMoveRight.Value
            .moveDown = nudMoveDown.Value
            .shrinkCircle = nudShrinkCircle.Value
            .shrink2Digits = nudShrink2Digits.Value
            .shrink3Digits = nudShrink3Digits.Value
            .inverse = chkInverse.Checked
            .largeCircle = chkLargeCircle.Checked
            .longCircle = chkLongCircle.Checked
            .doubleCircle = chkDoubleCircle.Checked
            .fillTens = chkFillTens.Checked
            .fillHundreds = chkFillHundreds.Checked
            .boldCircle = chkBoldCircle.Checked
            .boldNormal = chkBoldNormal.Checked
        End With
        ' Setting DialogResult last closes the dialog only after every field has been written.
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub
End Class
