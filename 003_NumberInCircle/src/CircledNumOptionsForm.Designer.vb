<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CircledNumOptionsForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CircledNumOptionsForm))
        Me.txtSeqName = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkSeqField = New System.Windows.Forms.CheckBox()
        Me.chkNoNum = New System.Windows.Forms.CheckBox()
        Me.chkAutoIncre = New System.Windows.Forms.CheckBox()
        Me.chkSuperScript = New System.Windows.Forms.CheckBox()
        Me.nudNumber = New System.Windows.Forms.NumericUpDown()
        Me.btnDefault = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.nudNumber, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'txtSeqName
        '
        resources.ApplyResources(Me.txtSeqName, "txtSeqName")
        Me.txtSeqName.Name = "txtSeqName"
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'chkSeqField
        '
        resources.ApplyResources(Me.chkSeqField, "chkSeqField")
        Me.chkSeqField.Name = "chkSeqField"
        Me.chkSeqField.UseVisualStyleBackColor = True
        '
        'chkNoNum
        '
        resources.ApplyResources(Me.chkNoNum, "chkNoNum")
        Me.chkNoNum.Name = "chkNoNum"
        Me.chkNoNum.UseVisualStyleBackColor = True
        '
        'chkAutoIncre
        '
        resources.ApplyResources(Me.chkAutoIncre, "chkAutoIncre")
        Me.chkAutoIncre.Checked = True
        Me.chkAutoIncre.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAutoIncre.Name = "chkAutoIncre"
        Me.chkAutoIncre.UseVisualStyleBackColor = True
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
        'btnDefault
        '
        resources.ApplyResources(Me.btnDefault, "btnDefault")
        Me.btnDefault.Name = "btnDefault"
        Me.btnDefault.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        resources.ApplyResources(Me.btnCancel, "btnCancel")
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'CircledNumOptionsForm
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.btnDefault)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.txtSeqName)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.chkSeqField)
        Me.Controls.Add(Me.chkNoNum)
        Me.Controls.Add(Me.chkAutoIncre)
        Me.Controls.Add(Me.chkSuperScript)
        Me.Controls.Add(Me.nudNumber)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.Name = "CircledNumOptionsForm"
        CType(Me.nudNumber, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtSeqName As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents chkSeqField As System.Windows.Forms.CheckBox
    Friend WithEvents chkNoNum As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutoIncre As System.Windows.Forms.CheckBox
    Friend WithEvents chkSuperScript As System.Windows.Forms.CheckBox
    Friend WithEvents nudNumber As System.Windows.Forms.NumericUpDown
    Friend WithEvents btnDefault As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
