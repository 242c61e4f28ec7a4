<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CircledNumInsForm
    Inherits System.Windows.Forms.Form

    'Form 重写 Dispose，以清理组件列表。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows 窗体设计器所必需的
    Private components As System.ComponentModel.IContainer

    '注意: 以下过程是 Windows 窗体设计器所必需的
    '可以使用 Windows 窗体设计器修改它。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CircledNumInsForm))
        Me.Label3 = New System.Windows.Forms.Label
        Me.btnInsertCircledNum = New System.Windows.Forms.Button
        Me.chkSuperScript = New System.Windows.Forms.CheckBox
        Me.nudNumber = New System.Windows.Forms.NumericUpDown
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOptions = New System.Windows.Forms.Button
        Me.chkAutoIncre = New System.Windows.Forms.CheckBox
        Me.btnSortCircledNumFN = New System.Windows.Forms.Button
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.chkNoNum = New System.Windows.Forms.CheckBox
        Me.btnCircleFootnotes = New System.Windows.Forms.Button
        Me.chkSeqField = New System.Windows.Forms.CheckBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnDefault = New System.Windows.Forms.Button
        Me.txtSeqName = New System.Windows.Forms.TextBox
        Me.btnSortSeqNum = New System.Windows.Forms.Button
        Me.btnInsertFootnote = New System.Windows.Forms.Button
        Me.btnInsertEndnote = New System.Windows.Forms.Button
        Me.btnSortCircledNumEN = New System.Windows.Forms.Button
        Me.btnCircleEndnotes = New System.Windows.Forms.Button
        Me.btnToggleFieldCodes = New System.Windows.Forms.Button
        Me.cmsCNI = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsmiQuickScrollDoc = New System.Windows.Forms.ToolStripMenuItem
        Me.btnNoteJump = New System.Windows.Forms.Button
        Me.btnDelNote = New System.Windows.Forms.Button
        CType(Me.nudNumber, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsCNI.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'btnInsertCircledNum
        '
        resources.ApplyResources(Me.btnInsertCircledNum, "btnInsertCircledNum")
        Me.btnInsertCircledNum.Image = My.Resources.Resources.Para_CircledNum
        Me.btnInsertCircledNum.Name = "btnInsertCircledNum"
        Me.btnInsertCircledNum.UseVisualStyleBackColor = True
        '
        'chkSuperScript
        '
        resources.ApplyResources(Me.chkSuperScript, "chkSuperScript")
        Me.chkSuperScript.Name = "chkSuperScript"
        Me.chkSuperScript.UseVisualStyleBackColor = True
        '
        'nudNumber
        '
        resources.ApplyResources(Me.nudNumber, "nudNumber")
        Me.nudNumber.Maximum = New Decimal(New Integer() {999, 0, 0, 0})
        Me.nudNumber.Name = "nudNumber"
        Me.nudNumber.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'btnCancel
        '
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnOptions
        '
        Me.btnOptions.Image = My.Resources.Resources.z_set_up
        resources.ApplyResources(Me.btnOptions, "btnOptions")
        Me.btnOptions.Name = "btnOptions"
        Me.btnOptions.UseVisualStyleBackColor = True
        '
        'chkAutoIncre
        '
        resources.ApplyResources(Me.chkAutoIncre, "chkAutoIncre")
        Me.chkAutoIncre.Checked = True
        Me.chkAutoIncre.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAutoIncre.Name = "chkAutoIncre"
        Me.chkAutoIncre.UseVisualStyleBackColor = True
        '
        'btnSortCircledNumFN
        '
        resources.ApplyResources(Me.btnSortCircledNumFN, "btnSortCircledNumFN")
        Me.btnSortCircledNumFN.Name = "btnSortCircledNumFN"
        Me.btnSortCircledNumFN.UseVisualStyleBackColor = True
        '
        'chkNoNum
        '
        resources.ApplyResources(Me.chkNoNum, "chkNoNum")
        Me.chkNoNum.Name = "chkNoNum"
        Me.chkNoNum.UseVisualStyleBackColor = True
        '
        'btnCircleFootnotes
        '
        resources.ApplyResources(Me.btnCircleFootnotes, "btnCircleFootnotes")
        Me.btnCircleFootnotes.Name = "btnCircleFootnotes"
        Me.btnCircleFootnotes.UseVisualStyleBackColor = True
        '
        'chkSeqField
        '
        resources.ApplyResources(Me.chkSeqField, "chkSeqField")
        Me.chkSeqField.Name = "chkSeqField"
        Me.chkSeqField.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        resources.ApplyResources(Me.btnOK, "btnOK")
        Me.btnOK.Name = "btnOK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnDefault
        '
        resources.ApplyResources(Me.btnDefault, "btnDefault")
        Me.btnDefault.Name = "btnDefault"
        Me.btnDefault.UseVisualStyleBackColor = True
        '
        'txtSeqName
        '
        resources.ApplyResources(Me.txtSeqName, "txtSeqName")
        Me.txtSeqName.Name = "txtSeqName"
        '
        'btnSortSeqNum
        '
        resources.ApplyResources(Me.btnSortSeqNum, "btnSortSeqNum")
        Me.btnSortSeqNum.Name = "btnSortSeqNum"
        Me.btnSortSeqNum.UseVisualStyleBackColor = True
        '
        'btnInsertFootnote
        '
        resources.ApplyResources(Me.btnInsertFootnote, "btnInsertFootnote")
        Me.btnInsertFootnote.Image = My.Resources.Resources.InsertFootNote_16
        Me.btnInsertFootnote.Name = "btnInsertFootnote"
        Me.btnInsertFootnote.UseVisualStyleBackColor = True
        '
        'btnInsertEndnote
        '
        resources.ApplyResources(Me.btnInsertEndnote, "btnInsertEndnote")
        Me.btnInsertEndnote.Image = My.Resources.Resources.InsertFootNote_16
        Me.btnInsertEndnote.Name = "btnInsertEndnote"
        Me.btnInsertEndnote.UseVisualStyleBackColor = True
        '
        'btnSortCircledNumEN
        '
        resources.ApplyResources(Me.btnSortCircledNumEN, "btnSortCircledNumEN")
        Me.btnSortCircledNumEN.Name = "btnSortCircledNumEN"
        Me.btnSortCircledNumEN.UseVisualStyleBackColor = True
        '
        'btnCircleEndnotes
        '
        resources.ApplyResources(Me.btnCircleEndnotes, "btnCircleEndnotes")
        Me.btnCircleEndnotes.Name = "btnCircleEndnotes"
        Me.btnCircleEndnotes.UseVisualStyleBackColor = True
        '
        'btnToggleFieldCodes
        '
        resources.ApplyResources(Me.btnToggleFieldCodes, "btnToggleFieldCodes")
        Me.btnToggleFieldCodes.Image = My.Resources.Resources.z_switch
        Me.btnToggleFieldCodes.Name = "btnToggleFieldCodes"
        Me.btnToggleFieldCodes.UseVisualStyleBackColor = True
        '
        'cmsCNI
        '
        Me.cmsCNI.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiQuickScrollDoc})
        Me.cmsCNI.Name = "cmsCNI"
        resources.ApplyResources(Me.cmsCNI, "cmsCNI")
        '
        'tsmiQuickScrollDoc
        '
        Me.tsmiQuickScrollDoc.Name = "tsmiQuickScrollDoc"
        resources.ApplyResources(Me.tsmiQuickScrollDoc, "tsmiQuickScrollDoc")
        '
        'btnNoteJump
        '
        resources.ApplyResources(Me.btnNoteJump, "btnNoteJump")
        Me.btnNoteJump.Image = My.Resources.Resources.Notes_NoteJump
        Me.btnNoteJump.Name = "btnNoteJump"
        Me.btnNoteJump.UseVisualStyleBackColor = True
        '
        'btnDelNote
        '
        resources.ApplyResources(Me.btnDelNote, "btnDelNote")
        Me.btnDelNote.Image = My.Resources.Resources.DelFootNote_16
        Me.btnDelNote.Name = "btnDelNote"
        Me.btnDelNote.UseVisualStyleBackColor = True
        '
        'CircledNumInsForm
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.txtSeqName)
        Me.Controls.Add(Me.btnCircleEndnotes)
        Me.Controls.Add(Me.btnCircleFootnotes)
        Me.Controls.Add(Me.btnToggleFieldCodes)
        Me.Controls.Add(Me.btnSortSeqNum)
        Me.Controls.Add(Me.btnSortCircledNumEN)
        Me.Controls.Add(Me.btnSortCircledNumFN)
        Me.Controls.Add(Me.btnDefault)
        Me.Controls.Add(Me.btnOptions)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnDelNote)
        Me.Controls.Add(Me.btnNoteJump)
        Me.Controls.Add(Me.btnInsertEndnote)
        Me.Controls.Add(Me.btnInsertFootnote)
        Me.Controls.Add(Me.btnInsertCircledNum)
        Me.Controls.Add(Me.chkSeqField)
        Me.Controls.Add(Me.chkNoNum)
        Me.Controls.Add(Me.chkAutoIncre)
        Me.Controls.Add(Me.chkSuperScript)
        Me.Controls.Add(Me.nudNumber)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "CircledNumInsForm"
        CType(Me.nudNumber, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmsCNI.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents btnInsertCircledNum As System.Windows.Forms.Button
    Friend WithEvents chkSuperScript As System.Windows.Forms.CheckBox
    Friend WithEvents nudNumber As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOptions As System.Windows.Forms.Button
    Friend WithEvents chkAutoIncre As System.Windows.Forms.CheckBox
    Friend WithEvents btnSortCircledNumFN As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents chkNoNum As System.Windows.Forms.CheckBox
    Friend WithEvents btnCircleFootnotes As System.Windows.Forms.Button
    Friend WithEvents chkSeqField As System.Windows.Forms.CheckBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnDefault As System.Windows.Forms.Button
    Friend WithEvents txtSeqName As System.Windows.Forms.TextBox
    Friend WithEvents btnSortSeqNum As System.Windows.Forms.Button
    Friend WithEvents btnInsertFootnote As System.Windows.Forms.Button
    Friend WithEvents btnInsertEndnote As System.Windows.Forms.Button
    Friend WithEvents btnSortCircledNumEN As System.Windows.Forms.Button
    Friend WithEvents btnCircleEndnotes As System.Windows.Forms.Button
    Friend WithEvents btnToggleFieldCodes As System.Windows.Forms.Button
    Friend WithEvents cmsCNI As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents tsmiQuickScrollDoc As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnNoteJump As System.Windows.Forms.Button
    Friend WithEvents btnDelNote As System.Windows.Forms.Button
End Class
