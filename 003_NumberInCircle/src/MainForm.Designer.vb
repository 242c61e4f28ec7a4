Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'This method is required for Windows Forms designer support.
    'Do not change the method contents inside the source code editor. The Forms designer might
    'not be able to load this method if it was changed manually.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainForm))
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.cmsNotifyIcon = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsmiCircledNum = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiAddInWordRibbon = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiAddinWpsRibbon = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiUpdate = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiCheckUpdate = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiReleaseNote = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator22 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmiSwitchWord2Wps2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.tsmiLidLogin = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiSelected2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiIntroTAD = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiIntroPWS = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiIntroTMK = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiHelp1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiVideos = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiUserMannual = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiReg = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsmiExit1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.timerCheckData4Trial = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.timerCheckData4Purch = New System.Windows.Forms.Timer(Me.components)
        Me.timerTadScalePic = New System.Windows.Forms.Timer(Me.components)
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.timerExecuteRecentMainFuncCmd = New System.Windows.Forms.Timer(Me.components)
        Me.timerTadScrollDocByLarge = New System.Windows.Forms.Timer(Me.components)
        Me.timerTadScrollDocByPage = New System.Windows.Forms.Timer(Me.components)
        Me.timerActivateWdObj = New System.Windows.Forms.Timer(Me.components)
        Me.timerMP = New System.Windows.Forms.Timer(Me.components)
        Me.timerRP = New System.Windows.Forms.Timer(Me.components)
        Me.timerAutoChangeFigSize = New System.Windows.Forms.Timer(Me.components)
        Me.timerImportFigSize = New System.Windows.Forms.Timer(Me.components)
        Me.timerShowCms = New System.Windows.Forms.Timer(Me.components)
        Me.timerShowTsmiRecentlyUsedDropDown = New System.Windows.Forms.Timer(Me.components)
        Me.timerExecuteRecentCmd = New System.Windows.Forms.Timer(Me.components)
        Me.timerPrizeAudioPlay = New System.Windows.Forms.Timer(Me.components)
        Me.timerDelay2ShowSetupForm = New System.Windows.Forms.Timer(Me.components)
        Me.cmsNotifyIcon.SuspendLayout()
        Me.SuspendLayout()
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.cmsNotifyIcon
        resources.ApplyResources(Me.NotifyIcon1, "NotifyIcon1")
        '
        'cmsNotifyIcon
        '
        Me.cmsNotifyIcon.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiCircledNum, Me.tsmiAddInWordRibbon, Me.tsmiAddinWpsRibbon, Me.tsmiUpdate, Me.ToolStripSeparator8, Me.tsmiLidLogin, Me.tsmiSelected2, Me.tsmiHelp1, Me.tsmiReg, Me.tsmiAbout, Me.tsmiExit1})
        Me.cmsNotifyIcon.Name = "cmsNotifyIcon"
        resources.ApplyResources(Me.cmsNotifyIcon, "cmsNotifyIcon")
        '
        'tsmiCircledNum
        '
        Me.tsmiCircledNum.Image = My.Resources.Resources.Para_CircledNum
        Me.tsmiCircledNum.Name = "tsmiCircledNum"
        resources.ApplyResources(Me.tsmiCircledNum, "tsmiCircledNum")
        '
        'tsmiAddInWordRibbon
        '
        Me.tsmiAddInWordRibbon.Image = My.Resources.Resources.WordRibbonHook
        Me.tsmiAddInWordRibbon.Name = "tsmiAddInWordRibbon"
        resources.ApplyResources(Me.tsmiAddInWordRibbon, "tsmiAddInWordRibbon")
        Me.tsmiAddInWordRibbon.Tag = "0"
        '
        'tsmiAddinWpsRibbon
        '
        Me.tsmiAddinWpsRibbon.Image = My.Resources.Resources.WordRibbonHook
        Me.tsmiAddinWpsRibbon.Name = "tsmiAddinWpsRibbon"
        resources.ApplyResources(Me.tsmiAddinWpsRibbon, "tsmiAddinWpsRibbon")
        Me.tsmiAddinWpsRibbon.Tag = "0"
        '
        'tsmiUpdate
        '
        Me.tsmiUpdate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiCheckUpdate, Me.tsmiReleaseNote, Me.ToolStripSeparator22, Me.tsmiSwitchWord2Wps2})
        Me.tsmiUpdate.Name = "tsmiUpdate"
        resources.ApplyResources(Me.tsmiUpdate, "tsmiUpdate")
        '
        'tsmiCheckUpdate
        '
        Me.tsmiCheckUpdate.Name = "tsmiCheckUpdate"
        resources.ApplyResources(Me.tsmiCheckUpdate, "tsmiCheckUpdate")
        '
        'tsmiReleaseNote
        '
        Me.tsmiReleaseNote.Name = "tsmiReleaseNote"
        resources.ApplyResources(Me.tsmiReleaseNote, "tsmiReleaseNote")
        '
        'ToolStripSeparator22
        '
        Me.ToolStripSeparator22.Name = "ToolStripSeparator22"
        resources.ApplyResources(Me.ToolStripSeparator22, "ToolStripSeparator22")
        '
        'tsmiSwitchWord2Wps2
        '
        Me.tsmiSwitchWord2Wps2.Image = My.Resources.Resources.z_switch
        Me.tsmiSwitchWord2Wps2.Name = "tsmiSwitchWord2Wps2"
        resources.ApplyResources(Me.tsmiSwitchWord2Wps2, "tsmiSwitchWord2Wps2")
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        resources.ApplyResources(Me.ToolStripSeparator8, "ToolStripSeparator8")
        '
        'tsmiLidLogin
        '
        Me.tsmiLidLogin.Image = My.Resources.Resources.UserLoggedOut
        Me.tsmiLidLogin.Name = "tsmiLidLogin"
        resources.ApplyResources(Me.tsmiLidLogin, "tsmiLidLogin")
        '
        'tsmiSelected2
        '
        Me.tsmiSelected2.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiIntroTAD, Me.tsmiIntroPWS, Me.tsmiIntroTMK})
        Me.tsmiSelected2.Image = My.Resources.Resources.Selected
        Me.tsmiSelected2.Name = "tsmiSelected2"
        resources.ApplyResources(Me.tsmiSelected2, "tsmiSelected2")
        '
        'tsmiIntroTAD
        '
        Me.tsmiIntroTAD.Image = My.Resources.Resources.z_main_func
        Me.tsmiIntroTAD.Name = "tsmiIntroTAD"
        resources.ApplyResources(Me.tsmiIntroTAD, "tsmiIntroTAD")
        '
        'tsmiIntroPWS
        '
        Me.tsmiIntroPWS.Image = My.Resources.Resources.pws_icon_32
        Me.tsmiIntroPWS.Name = "tsmiIntroPWS"
        resources.ApplyResources(Me.tsmiIntroPWS, "tsmiIntroPWS")
        '
        'tsmiIntroTMK
        '
        Me.tsmiIntroTMK.Image = My.Resources.Resources.tmk_32
        Me.tsmiIntroTMK.Name = "tsmiIntroTMK"
        resources.ApplyResources(Me.tsmiIntroTMK, "tsmiIntroTMK")
        '
        'tsmiHelp1
        '
        Me.tsmiHelp1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiVideos, Me.tsmiUserMannual})
        Me.tsmiHelp1.Name = "tsmiHelp1"
        resources.ApplyResources(Me.tsmiHelp1, "tsmiHelp1")
        '
        'tsmiVideos
        '
        Me.tsmiVideos.Name = "tsmiVideos"
        resources.ApplyResources(Me.tsmiVideos, "tsmiVideos")
        '
        'tsmiUserMannual
        '
        Me.tsmiUserMannual.Name = "tsmiUserMannual"
        resources.ApplyResources(Me.tsmiUserMannual, "tsmiUserMannual")
        '
        'tsmiReg
        '
        Me.tsmiReg.Name = "tsmiReg"
        resources.ApplyResources(Me.tsmiReg, "tsmiReg")
        '
        'tsmiAbout
        '
        Me.tsmiAbout.Name = "tsmiAbout"
        resources.ApplyResources(Me.tsmiAbout, "tsmiAbout")
        '
        'tsmiExit1
        '
        Me.tsmiExit1.Name = "tsmiExit1"
        resources.ApplyResources(Me.tsmiExit1, "tsmiExit1")
        '
        'timerCheckData4Trial
        '
        Me.timerCheckData4Trial.Interval = 86400000
        '
        'timerCheckData4Purch
        '
        Me.timerCheckData4Purch.Interval = 172800000
        '
        'timerTadScalePic
        '
        Me.timerTadScalePic.Interval = 1
        '
        'timerExecuteRecentMainFuncCmd
        '
        Me.timerExecuteRecentMainFuncCmd.Interval = 1
        '
        'timerTadScrollDocByLarge
        '
        Me.timerTadScrollDocByLarge.Interval = 1
        '
        'timerTadScrollDocByPage
        '
        Me.timerTadScrollDocByPage.Interval = 1
        '
        'timerActivateWdObj
        '
        Me.timerActivateWdObj.Interval = 1
        '
        'timerMP
        '
        Me.timerMP.Interval = 1800000
        '
        'timerRP
        '
        Me.timerRP.Interval = 1
        '
        'timerAutoChangeFigSize
        '
        Me.timerAutoChangeFigSize.Interval = 1
        '
        'timerImportFigSize
        '
        Me.timerImportFigSize.Interval = 1
        '
        'timerShowTsmiRecentlyUsedDropDown
        '
        Me.timerShowTsmiRecentlyUsedDropDown.Interval = 1
        '
        'timerExecuteRecentCmd
        '
        Me.timerExecuteRecentCmd.Interval = 1
        '
        'timerPrizeAudioPlay
        '
        Me.timerPrizeAudioPlay.Interval = 300
        '
        'MainForm
        '
        Me.AllowDrop = True
        resources.ApplyResources(Me, "$this")
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ControlBox = False
        Me.DoubleBuffered = True
        Me.ForeColor = System.Drawing.SystemColors.ControlText
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "MainForm"
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.TransparencyKey = System.Drawing.SystemColors.Control
        Me.cmsNotifyIcon.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents cmsNotifyIcon As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents tsmiExit1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiHelp1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents timerCheckData4Trial As System.Windows.Forms.Timer
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents timerCheckData4Purch As System.Windows.Forms.Timer
    Friend WithEvents timerTadScalePic As System.Windows.Forms.Timer
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents timerExecuteRecentMainFuncCmd As System.Windows.Forms.Timer
    Friend WithEvents timerTadScrollDocByLarge As System.Windows.Forms.Timer
    Friend WithEvents timerTadScrollDocByPage As System.Windows.Forms.Timer
    Friend WithEvents tsmiAddInWordRibbon As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents timerActivateWdObj As System.Windows.Forms.Timer
    Friend WithEvents timerMP As System.Windows.Forms.Timer
    Friend WithEvents timerRP As System.Windows.Forms.Timer
    Friend WithEvents tsmiVideos As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiUserMannual As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents timerAutoChangeFigSize As System.Windows.Forms.Timer
    Friend WithEvents timerImportFigSize As System.Windows.Forms.Timer
    Friend WithEvents tsmiUpdate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiCheckUpdate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiReleaseNote As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents timerShowCms As System.Windows.Forms.Timer
    Friend WithEvents timerShowTsmiRecentlyUsedDropDown As System.Windows.Forms.Timer
    Friend WithEvents timerExecuteRecentCmd As System.Windows.Forms.Timer
    Friend WithEvents timerPrizeAudioPlay As System.Windows.Forms.Timer
    Friend WithEvents timerDelay2ShowSetupForm As System.Windows.Forms.Timer
    Friend WithEvents tsmiReg As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiLidLogin As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiSelected2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiAddinWpsRibbon As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator22 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents tsmiSwitchWord2Wps2 As ToolStripMenuItem
    Friend WithEvents tsmiCircledNum As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiIntroTAD As ToolStripMenuItem
End Class
