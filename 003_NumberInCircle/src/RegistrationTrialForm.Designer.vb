<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RegistrationTrialForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RegistrationTrialForm))
        Me.btnReg = New System.Windows.Forms.Button()
        Me.txtRC = New System.Windows.Forms.TextBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.txtTC = New System.Windows.Forms.TextBox()
        Me.txtCoupon = New System.Windows.Forms.TextBox()
        Me.picMyCommerce = New System.Windows.Forms.PictureBox()
        Me.btnGetRC = New System.Windows.Forms.Button()
        Me.btnTry = New System.Windows.Forms.Button()
        Me.cboEmailRC = New System.Windows.Forms.ComboBox()
        Me.rdoReg = New System.Windows.Forms.RadioButton()
        Me.rdoTry = New System.Windows.Forms.RadioButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.pnlRC = New System.Windows.Forms.Panel()
        Me.rdoCorporate = New System.Windows.Forms.RadioButton()
        Me.rdoPersonal = New System.Windows.Forms.RadioButton()
        Me.grpRCperiod = New System.Windows.Forms.GroupBox()
        Me.chkCoupon = New System.Windows.Forms.CheckBox()
        Me.nudNdays = New System.Windows.Forms.NumericUpDown()
        Me.nudUserCnt = New System.Windows.Forms.NumericUpDown()
        Me.pnlCoupon = New System.Windows.Forms.Panel()
        Me.cboPeriods = New System.Windows.Forms.ComboBox()
        Me.lblNdays = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblPeriods = New System.Windows.Forms.Label()
        Me.btnRegenRC = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.pnlTC = New System.Windows.Forms.Panel()
        Me.btnFollow = New System.Windows.Forms.Button()
        Me.picSocialNetworks = New System.Windows.Forms.PictureBox()
        Me.cboSocialNetworks = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cboEmailTC = New System.Windows.Forms.ComboBox()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.LinkLabel2 = New System.Windows.Forms.LinkLabel()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        CType(Me.picMyCommerce, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlRC.SuspendLayout()
        Me.grpRCperiod.SuspendLayout()
        CType(Me.nudNdays, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudUserCnt, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlTC.SuspendLayout()
        CType(Me.picSocialNetworks, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnReg
        '
        resources.ApplyResources(Me.btnReg, "btnReg")
        Me.btnReg.Name = "btnReg"
        Me.btnReg.UseVisualStyleBackColor = True
        '
        'txtRC
        '
        resources.ApplyResources(Me.txtRC, "txtRC")
        Me.txtRC.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtRC.Name = "txtRC"
        Me.ToolTip1.SetToolTip(Me.txtRC, resources.GetString("txtRC.ToolTip"))
        Me.ToolTip1.AutoPopDelay = 10000
        Me.ToolTip1.InitialDelay = 100
        Me.ToolTip1.ReshowDelay = 100
        '
        'ToolTip1
        '
        '
        'txtTC
        '
        Me.txtTC.ForeColor = System.Drawing.SystemColors.ControlDark
        resources.ApplyResources(Me.txtTC, "txtTC")
        Me.txtTC.Name = "txtTC"
        Me.ToolTip1.SetToolTip(Me.txtTC, resources.GetString("txtTC.ToolTip"))
        '
        'txtCoupon
        '
        Me.txtCoupon.ForeColor = System.Drawing.SystemColors.WindowText
        resources.ApplyResources(Me.txtCoupon, "txtCoupon")
        Me.txtCoupon.Name = "txtCoupon"
        Me.ToolTip1.SetToolTip(Me.txtCoupon, resources.GetString("txtCoupon.ToolTip"))
        '
        'picMyCommerce
        '
        Me.picMyCommerce.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picMyCommerce.Image = My.Resources.Resources.MyCommerce_LOGO
        resources.ApplyResources(Me.picMyCommerce, "picMyCommerce")
        Me.picMyCommerce.Name = "picMyCommerce"
        Me.picMyCommerce.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picMyCommerce, resources.GetString("picMyCommerce.ToolTip"))
        '
        'btnGetRC
        '
        resources.ApplyResources(Me.btnGetRC, "btnGetRC")
        Me.btnGetRC.Image = My.Resources.Resources.Aplipay
        Me.btnGetRC.Name = "btnGetRC"
        Me.ToolTip1.SetToolTip(Me.btnGetRC, resources.GetString("btnGetRC.ToolTip"))
        Me.btnGetRC.UseVisualStyleBackColor = True
        '
        'btnTry
        '
        resources.ApplyResources(Me.btnTry, "btnTry")
        Me.btnTry.Name = "btnTry"
        Me.ToolTip1.SetToolTip(Me.btnTry, resources.GetString("btnTry.ToolTip"))
        Me.btnTry.UseVisualStyleBackColor = True
        '
        'cboEmailRC
        '
        Me.cboEmailRC.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cboEmailRC.FormattingEnabled = True
        resources.ApplyResources(Me.cboEmailRC, "cboEmailRC")
        Me.cboEmailRC.Name = "cboEmailRC"
        '
        'rdoReg
        '
        resources.ApplyResources(Me.rdoReg, "rdoReg")
        Me.rdoReg.Name = "rdoReg"
        Me.rdoReg.TabStop = True
        Me.rdoReg.UseVisualStyleBackColor = True
        '
        'rdoTry
        '
        resources.ApplyResources(Me.rdoTry, "rdoTry")
        Me.rdoTry.Checked = True
        Me.rdoTry.Name = "rdoTry"
        Me.rdoTry.TabStop = True
        Me.rdoTry.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        resources.ApplyResources(Me.Label2, "Label2")
        Me.Label2.Name = "Label2"
        '
        'pnlRC
        '
        Me.pnlRC.Controls.Add(Me.rdoCorporate)
        Me.pnlRC.Controls.Add(Me.rdoPersonal)
        Me.pnlRC.Controls.Add(Me.btnReg)
        Me.pnlRC.Controls.Add(Me.txtRC)
        Me.pnlRC.Controls.Add(Me.grpRCperiod)
        Me.pnlRC.Controls.Add(Me.Label3)
        resources.ApplyResources(Me.pnlRC, "pnlRC")
        Me.pnlRC.Name = "pnlRC"
        '
        'rdoCorporate
        '
        resources.ApplyResources(Me.rdoCorporate, "rdoCorporate")
        Me.rdoCorporate.Name = "rdoCorporate"
        Me.rdoCorporate.TabStop = True
        Me.rdoCorporate.UseVisualStyleBackColor = True
        '
        'rdoPersonal
        '
        resources.ApplyResources(Me.rdoPersonal, "rdoPersonal")
        Me.rdoPersonal.Name = "rdoPersonal"
        Me.rdoPersonal.TabStop = True
        Me.rdoPersonal.UseVisualStyleBackColor = True
        '
        'grpRCperiod
        '
        Me.grpRCperiod.Controls.Add(Me.btnGetRC)
        Me.grpRCperiod.Controls.Add(Me.chkCoupon)
        Me.grpRCperiod.Controls.Add(Me.nudNdays)
        Me.grpRCperiod.Controls.Add(Me.txtCoupon)
        Me.grpRCperiod.Controls.Add(Me.picMyCommerce)
        Me.grpRCperiod.Controls.Add(Me.nudUserCnt)
        Me.grpRCperiod.Controls.Add(Me.pnlCoupon)
        Me.grpRCperiod.Controls.Add(Me.cboPeriods)
        Me.grpRCperiod.Controls.Add(Me.lblNdays)
        Me.grpRCperiod.Controls.Add(Me.Label4)
        Me.grpRCperiod.Controls.Add(Me.lblPeriods)
        Me.grpRCperiod.Controls.Add(Me.btnRegenRC)
        Me.grpRCperiod.Controls.Add(Me.cboEmailRC)
        resources.ApplyResources(Me.grpRCperiod, "grpRCperiod")
        Me.grpRCperiod.Name = "grpRCperiod"
        Me.grpRCperiod.TabStop = False
        '
        'chkCoupon
        '
        resources.ApplyResources(Me.chkCoupon, "chkCoupon")
        Me.chkCoupon.Name = "chkCoupon"
        Me.chkCoupon.UseVisualStyleBackColor = True
        '
        'nudNdays
        '
        resources.ApplyResources(Me.nudNdays, "nudNdays")
        Me.nudNdays.Maximum = New Decimal(New Integer() {50, 0, 0, 0})
        Me.nudNdays.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudNdays.Name = "nudNdays"
        Me.nudNdays.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'nudUserCnt
        '
        resources.ApplyResources(Me.nudUserCnt, "nudUserCnt")
        Me.nudUserCnt.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudUserCnt.Name = "nudUserCnt"
        Me.nudUserCnt.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'pnlCoupon
        '
        resources.ApplyResources(Me.pnlCoupon, "pnlCoupon")
        Me.pnlCoupon.Name = "pnlCoupon"
        '
        'cboPeriods
        '
        Me.cboPeriods.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboPeriods.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        resources.ApplyResources(Me.cboPeriods, "cboPeriods")
        Me.cboPeriods.FormattingEnabled = True
        Me.cboPeriods.Items.AddRange(New Object() {resources.GetString("cboPeriods.Items"), resources.GetString("cboPeriods.Items1"), resources.GetString("cboPeriods.Items2")})
        Me.cboPeriods.Name = "cboPeriods"
        '
        'lblNdays
        '
        resources.ApplyResources(Me.lblNdays, "lblNdays")
        Me.lblNdays.Name = "lblNdays"
        '
        'Label4
        '
        resources.ApplyResources(Me.Label4, "Label4")
        Me.Label4.Name = "Label4"
        '
        'lblPeriods
        '
        resources.ApplyResources(Me.lblPeriods, "lblPeriods")
        Me.lblPeriods.Name = "lblPeriods"
        '
        'btnRegenRC
        '
        resources.ApplyResources(Me.btnRegenRC, "btnRegenRC")
        Me.btnRegenRC.Name = "btnRegenRC"
        Me.btnRegenRC.UseVisualStyleBackColor = True
        '
        'Label3
        '
        resources.ApplyResources(Me.Label3, "Label3")
        Me.Label3.Name = "Label3"
        '
        'pnlTC
        '
        Me.pnlTC.Controls.Add(Me.btnFollow)
        Me.pnlTC.Controls.Add(Me.picSocialNetworks)
        Me.pnlTC.Controls.Add(Me.cboSocialNetworks)
        Me.pnlTC.Controls.Add(Me.Label1)
        Me.pnlTC.Controls.Add(Me.cboEmailTC)
        Me.pnlTC.Controls.Add(Me.btnTry)
        Me.pnlTC.Controls.Add(Me.txtTC)
        resources.ApplyResources(Me.pnlTC, "pnlTC")
        Me.pnlTC.Name = "pnlTC"
        '
        'btnFollow
        '
        resources.ApplyResources(Me.btnFollow, "btnFollow")
        Me.btnFollow.Name = "btnFollow"
        Me.btnFollow.UseVisualStyleBackColor = True
        '
        'picSocialNetworks
        '
        resources.ApplyResources(Me.picSocialNetworks, "picSocialNetworks")
        Me.picSocialNetworks.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picSocialNetworks.Name = "picSocialNetworks"
        Me.picSocialNetworks.TabStop = False
        '
        'cboSocialNetworks
        '
        Me.cboSocialNetworks.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboSocialNetworks.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboSocialNetworks.FormattingEnabled = True
        resources.ApplyResources(Me.cboSocialNetworks, "cboSocialNetworks")
        Me.cboSocialNetworks.Items.AddRange(New Object() {resources.GetString("cboSocialNetworks.Items"), resources.GetString("cboSocialNetworks.Items1")})
        Me.cboSocialNetworks.Name = "cboSocialNetworks"
        '
        'Label1
        '
        resources.ApplyResources(Me.Label1, "Label1")
        Me.Label1.Name = "Label1"
        '
        'cboEmailTC
        '
        Me.cboEmailTC.ForeColor = System.Drawing.SystemColors.ControlDark
        Me.cboEmailTC.FormattingEnabled = True
        resources.ApplyResources(Me.cboEmailTC, "cboEmailTC")
        Me.cboEmailTC.Name = "cboEmailTC"
        '
        'LinkLabel1
        '
        resources.ApplyResources(Me.LinkLabel1, "LinkLabel1")
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.TabStop = True
        '
        'LinkLabel2
        '
        resources.ApplyResources(Me.LinkLabel2, "LinkLabel2")
        Me.LinkLabel2.Name = "LinkLabel2"
        Me.LinkLabel2.TabStop = True
        '
        'Timer1
        '
        Me.Timer1.Interval = 1
        '
        'RegistrationTrialForm
        '
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.LinkLabel2)
        Me.Controls.Add(Me.LinkLabel1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.rdoTry)
        Me.Controls.Add(Me.rdoReg)
        Me.Controls.Add(Me.pnlTC)
        Me.Controls.Add(Me.pnlRC)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "RegistrationTrialForm"
        CType(Me.picMyCommerce, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlRC.ResumeLayout(False)
        Me.pnlRC.PerformLayout()
        Me.grpRCperiod.ResumeLayout(False)
        Me.grpRCperiod.PerformLayout()
        CType(Me.nudNdays, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudUserCnt, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlTC.ResumeLayout(False)
        Me.pnlTC.PerformLayout()
        CType(Me.picSocialNetworks, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnReg As System.Windows.Forms.Button
    Friend WithEvents txtRC As System.Windows.Forms.TextBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents rdoReg As System.Windows.Forms.RadioButton
    Friend WithEvents rdoTry As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnGetRC As System.Windows.Forms.Button
    Friend WithEvents cboEmailRC As System.Windows.Forms.ComboBox
    Friend WithEvents pnlRC As System.Windows.Forms.Panel
    Friend WithEvents pnlTC As System.Windows.Forms.Panel
    Friend WithEvents cboEmailTC As System.Windows.Forms.ComboBox
    Friend WithEvents btnTry As System.Windows.Forms.Button
    Friend WithEvents txtTC As System.Windows.Forms.TextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents picMyCommerce As System.Windows.Forms.PictureBox
    Friend WithEvents grpRCperiod As System.Windows.Forms.GroupBox
    Friend WithEvents txtCoupon As System.Windows.Forms.TextBox
    Friend WithEvents chkCoupon As System.Windows.Forms.CheckBox
    Friend WithEvents pnlCoupon As System.Windows.Forms.Panel
    Friend WithEvents cboPeriods As System.Windows.Forms.ComboBox
    Friend WithEvents lblPeriods As System.Windows.Forms.Label
    Friend WithEvents btnRegenRC As System.Windows.Forms.Button
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents LinkLabel2 As System.Windows.Forms.LinkLabel
    Friend WithEvents picSocialNetworks As System.Windows.Forms.PictureBox
    Friend WithEvents cboSocialNetworks As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents rdoCorporate As System.Windows.Forms.RadioButton
    Friend WithEvents rdoPersonal As System.Windows.Forms.RadioButton
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents nudUserCnt As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnFollow As System.Windows.Forms.Button
    Friend WithEvents nudNdays As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblNdays As System.Windows.Forms.Label
End Class
