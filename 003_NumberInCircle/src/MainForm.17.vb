' Runs the main form's tray-menu and add-in entry points: inserting circled numbers, sorting or
' removing circles on endnote and footnote numbers, switching between the Word and WPS targets,
' update checks, registration, and installing or removing the ribbon add-in. Each document
' operation is bracketed by AddinPreTad and AddinPostTad and reports its result or exception text
' through TadShowMsg, with a title chosen by wpsVersion. Add-in installation starts an external
' process and finishes in an Exited handler; that handler runs off the UI thread, so it turns
' CheckForIllegalCrossThreadCalls off while it touches forms. Timers re-check trial or purchase
' data read from mruObj and close the form when a check fails. The whole file is compiled only
' when enInstall is not defined.
#If Not enInstall Then
Option Explicit On

Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Win32
Imports Microsoft.Office.Interop
Imports System.Threading
Imports System.ComponentModel.Design
Imports System.Management
Imports System.ComponentModel
Imports XlUsoInfo.XlUso.WsFuncs
Imports Common.Utils.FileRelated
Imports NumberInCircle.ModTypeDef
Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Sorts the circled endnote numbers, or removes their circles when removeCirclesInBatch is
    ''' set. Success text and exception text both flow into the same msgText and msgTitle pair,
    ''' which is shown only after the Try block has finished cleaning up.
    ''' </summary>
    Private Sub AddinSortEntCircledNumbersGo()

        Dim msgText As String
        Dim msgTitle As String
        Try
            Me.AddinPreTad("NIC_SortEntCircledNumbers")
            ' The numbering rule is set before either branch runs, so sorting and removal both
            ' work from the same rule.
            SetEntNumberingRule()
            ' delRng4CircledNum stays True only for the duration of the batch. The Finally block
            ' clears it, so a thrown exception cannot leave it set.
            delRng4CircledNum = True
            If removeCirclesInBatch Then
                RemoveEntNumbersCircles()
                msgText = My.Resources.TadStrings.msgRemoveEntNumberCirclesCompleted
            Else
                SortEntCircledNumbers()
                msgText = My.Resources.TadStrings.msgSortEntCircledNumbersCompleted
            End If
            ' IIf evaluates both resource strings and returns Object, which is implicitly
            ' converted to String here.
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        Catch ex As Exception
            msgText = ex.Message
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        Finally
            delRng4CircledNum = False
            Me.AddinPostTad(False)
        End Try

        ' A missing progress form replaces whatever was collected above, including an exception
        ' message, with the no-endnote prompt. Otherwise the progress form is closed and disposed
        ' before the result is shown, so the message box never sits behind it.
        If IsNothing(prgsForm) Then
            msgText = My.Resources.TadStrings.msgSortCircledNumbersNoEndnote
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgPromptWPS, My.Resources.TadStrings.msgPromptWord)
            TadShowMsg(msgText, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
        Else
            prgsForm.Close()
            Me.DisposeFormAndEmptySpace(prgsForm)
            TadShowMsg(msgText, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
        End If

    End Sub

    ''' <summary>
    ''' Footnote counterpart of AddinSortEntCircledNumbersGo, with the same flag handling, the same
    ''' message selection and the same check on the progress form.
    ''' </summary>
    Private Sub AddinSortFntCircledNumbersGo()

        Dim msgText As String
        Dim msgTitle As String
        Try
            Me.AddinPreTad("NIC_SortFntCircledNumbers")
            SetFntNumberingRule()
            delRng4CircledNum = True
            If removeCirclesInBatch Then
                RemoveFntNumbersCircles()
                msgText = My.Resources.TadStrings.msgRemoveFntNumberCirclesCompleted
            Else
                SortFntCircledNumbers()
                msgText = My.Resources.TadStrings.msgSortFntCircledNumbersCompleted
            End If
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        Catch ex As Exception
            msgText = ex.Message
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        Finally
            delRng4CircledNum = False
            Me.AddinPostTad(False)
        End Try

        ' With no progress form, the no-footnote prompt replaces the text collected above.
        If IsNothing(prgsForm) Then
            msgText = My.Resources.TadStrings.msgSortCircledNumbersNoFootnote
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgPromptWPS, My.Resources.TadStrings.msgPromptWord)
            TadShowMsg(msgText, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
        Else
            prgsForm.Close()
            Me.DisposeFormAndEmptySpace(prgsForm)
            TadShowMsg(msgText, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
        End If

    End Sub

    ''' <summary>
    ''' Opens the circled-number insertion form without blocking; tsmiCircledNum_Click opens the
    ''' same form modally. Only one instance is allowed while cniForm is set.
    ''' </summary>
    Public Sub AddinCircledNumIns()
        If Not IsNothing(cniForm) Then
            TadShowMsg(My.Resources.TadStrings.msgCircledNumInsFormAlreadyOpened, IIf(mf.wpsVersion, My.Resources.TadStrings.msgPromptWPS, My.Resources.TadStrings.msgPromptWord), MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
            Return
        End If
        ' The foreground window is recorded before the new form appears and can take focus.
        fgHwndB4PopUp = GetForegroundWindow()
        cniForm = New CircledNumInsForm
        cniForm.Show()
    End Sub

    ''' <summary>
    ''' The setup form is shown modally and disposed once it closes.
    ''' </summary>
    Public Sub AddinShowSetupForm()
        Dim frm As New CircledNumberForm

        frm.ShowDialog(Me)
        mf.DisposeFormAndEmptySpace(frm)
    End Sub

    ''' <summary>
    ''' Chooses between two about-form routines depending on whether the add-in has been started.
    ''' </summary>
    Public Sub AddinShowAboutForm(addinStarted As Boolean)
        If addinStarted Then
            ShowAboutForm()
        Else
            ShowAboutFormB4AddinStarted()
        End If
    End Sub

    ''' <summary>
    ''' Inserts using the settings held in mf.CircleNum, choosing by selection shape. Several
    ''' paragraphs go to a batch insert. A collapsed caret gets one number and may auto-increment.
    ''' Any other selection is wrapped in a circle.
    ''' </summary>
    Public Sub AddinInsertCircledNum()
        Dim num As Integer
        Dim superScript As Boolean
        Dim noNum As Boolean
        Dim seqField As Boolean
        Dim seqName As String

        With mf.CircleNum
            ' The stored number is converted to Integer and validated before any other setting is
            ' read. An invalid number leaves the document untouched.
            num = CType(.num, Integer)

            If Not CheckValid4CircledNumInsertion(num) Then Exit Sub
            superScript = .superScript
            noNum = .noNum
            seqField = .seqField
            seqName = .seqName
        End With

        ' The multi-paragraph test comes first, so a selection spanning paragraphs is
        ' batch-inserted even though it is also not collapsed.
        If mf.IsMultiParasSelected Then
            mf.AddinBatchInsertCircledNumWrapper(num, superScript, noNum)
        ElseIf mf.IsSelCollapsed Then
            ' Only this path passes seqField and seqName.
            mf.AddinInsertCircledNumWrapper(num, superScript, noNum, seqField, seqName)
            With mf.CircleNum
                If .autoIncre Then
                    ' Auto-increment stops at 999. For example, 998 becomes 999, and then 999
                    ' stays 999 on later inserts.
                    If .num < 999 Then
                        .num += 1
                        ' The open options form's number box is kept in step; the Integer is
                        ' converted to Decimal by way of its string form.
                        If Not IsNothing(cnoForm) Then cnoForm.nudNumber.Value = Decimal.Parse(.num.ToString)
                    End If
                End If
            End With
        Else
            ' True is passed as noNum here, whatever the stored noNum setting is.
            mf.AddinInsertCircleWithSelWrapper(num, superScript, True)
        End If
    End Sub

    ''' <summary>
    ''' Wraps BatchInsertCircledNum. AddinPostTad gets True only after the insert returns; an
    ''' exception shows its message and then calls AddinPostTad(False).
    ''' </summary>
    Friend Sub AddinBatchInsertCircledNumWrapper(num As Integer, superScript As Boolean, noNum As Boolean)

        Me.AddinPreTad("NIC_BatInsCircledNum")
        Try
            BatchInsertCircledNum(num, superScript, noNum)
            Me.AddinPostTad(True)
        Catch ex As Exception
            Dim msgTitle = IIf(mf.wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
            TadShowMsg(ex.Message, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
            Me.AddinPostTad(False)
        End Try
    End Sub

    ''' <summary>
    ''' Single-insert wrapper with the same success and failure pattern as the batch wrapper,
    ''' passing the sequence-field options through.
    ''' </summary>
    Friend Sub AddinInsertCircledNumWrapper(num As Integer, superScript As Boolean, noNum As Boolean, seqField As Boolean, seqName As String)

        Me.AddinPreTad("NIC_InsCircledNum")
        Try
            InsertCircledNum(num, superScript, noNum, seqField, seqName)
            Me.AddinPostTad(True)
        Catch ex As Exception
            Dim msgTitle = IIf(mf.wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
            TadShowMsg(ex.Message, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
            Me.AddinPostTad(False)
        End Try
    End Sub

    ''' <summary>
    ''' Wrapper for circling the current selection, with the same success and failure pattern.
    ''' </summary>
    Friend Sub AddinInsertCircleWithSelWrapper(num As Integer, superScript As Boolean, noNum As Boolean)

        Me.AddinPreTad("NIC_InsCircledNumWithSel")
        Try
            InsertCircledWithSel(num, superScript, noNum)
            Me.AddinPostTad(True)
        Catch ex As Exception
            Dim msgTitle = IIf(mf.wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
            TadShowMsg(ex.Message, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
            Me.AddinPostTad(False)
        End Try
    End Sub

    ''' <summary>
    ''' Check for updates is usable only when Registered or RegWhileTryIt is set; otherwise it is
    ''' disabled and its tooltip explains why.
    ''' </summary>
    Private Sub tsmiUpdate_DropDownOpening(sender As Object, e As EventArgs) Handles tsmiUpdate.DropDownOpening
        If Not Registered AndAlso Not RegWhileTryIt Then
            tsmiCheckUpdate.ToolTipText = My.Resources.TadStrings.msgFunctionActiveAfterRegistered
            tsmiCheckUpdate.Enabled = False
        Else
            tsmiCheckUpdate.ToolTipText = ""
            tsmiCheckUpdate.Enabled = True
        End If
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' End stops the whole process at once, so closing the main form while a registration form
        ' is open skips the usual FormClosed work.
        If Not IsNothing(regTryForm) Then End

    End Sub

    ''' <summary>
    ''' UpdateMru runs on a new thread that is not joined, so the close continues while it works.
    ''' SetCulture is applied to that thread before it starts.
    ''' </summary>
    Private Sub MainForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        Dim xThread As New Thread(AddressOf UpdateMru)
        SetCulture(xThread)
        xThread.Start()

        ' The mutex and the optional updater are handled only when the form was not created from
        ' the ribbon.
        If Not created4mRibbon Then
            DisposeAppMutex()
            If updateAfterClose Then RunUpdater()
        End If

    End Sub


    ''' <summary>
    ''' Re-checks trial data on each tick, but only in trial mode. The serial number and misc values
    ''' come from the current mruObj XML.
    ''' </summary>
    Private Sub timerCheckData4Trial_Tick(sender As Object, e As EventArgs) Handles timerCheckData4Trial.Tick

        Dim sn As String
        With mruObj.mruXElem
            sn = .Element("SerialNumber").Value
        End With

        If TryIt Then
            Dim misc = mruObj.mruXElem.Element("Miscellaneous").Value
            ' A failed check stops this timer before Close, so the tick cannot run again during
            ' shutdown.
            If Not CheckData4Trial(sn, "T", misc) Then
                timerCheckData4Trial.Stop()
                Me.Close()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Purchase counterpart of the trial timer. It runs the check only when Registered or
    ''' RegWhileTryIt is set, and passes a code chosen by enVersion.
    ''' </summary>
    Private Sub timerCheckData4Purch_Tick(sender As Object, e As EventArgs) Handles timerCheckData4Purch.Tick

        Dim sn As String
        With mruObj.mruXElem
            sn = .Element("SerialNumber").Value
        End With

        If Registered OrElse RegWhileTryIt Then
            Dim misc = mruObj.mruXElem.Element("Miscellaneous").Value
            If Not CheckData4Purch(sn, IIf(enVersion, "E", "S"), "T", misc, xmlCt) Then
                timerCheckData4Purch.Stop()
                Me.Close()
            End If
        End If

    End Sub

    ''' <summary>
    ''' One-shot timer: stopping it first means wdObj is activated once per Start.
    ''' </summary>
    Private Sub timerActivateWdObj_Tick(sender As Object, e As EventArgs) Handles timerActivateWdObj.Tick

        timerActivateWdObj.Stop()
        ' The cross-thread check is suspended just around the Activate call and then restored.
        CheckForIllegalCrossThreadCalls = False
        wdObj.Activate()
        CheckForIllegalCrossThreadCalls = True
    End Sub

    ''' <summary>
    ''' One-shot timer. A serial number matching ChkPattern4PurchSN goes to MpWdObj; any other value
    ''' only updates the MRU XML file.
    ''' </summary>
    Private Sub timerMP_Tick(sender As Object, e As EventArgs) Handles timerMP.Tick

        timerMP.Stop()
        Dim sn As String
        With mruObj.mruXElem
            sn = .Element("SerialNumber").Value
        End With


        If ChkPattern4PurchSN(sn) Then
            MpWdObj(New String() {sn, IIf(enVersion, "E", "S"), "T", "l"})
        Else
            UpdateMruXmlFileFnsbW("l")
        End If

    End Sub

    ''' <summary>
    ''' Fires once: each Start yields a single tick that just stops the timer.
    ''' </summary>
    Private Sub timerRP_Tick(sender As Object, e As EventArgs) Handles timerRP.Tick

        timerRP.Stop()

    End Sub

    Private Sub tsmiAddInWordRibbon_Click(sender As Object, e As EventArgs) Handles tsmiAddInWordRibbon.Click
        ToggleAddinHook2Word()
    End Sub

    Private Sub tsmiAddinWpsRibbon_Click(sender As Object, e As EventArgs) Handles tsmiAddinWpsRibbon.Click
        ToggleAddinHook2Wps()
    End Sub

    ''' <summary>
    ''' Word takes the add-in as the VSTO solution WordRibbon\WordAddin_NIC.vsto beside the
    ''' program, through VSTOInstaller of the VSTO runtime; a missing runtime is downloaded and
    ''' installed first. Without the .vsto the COM add-in DLL is registered, as for WPS. The
    ''' Exited handlers report the outcome; a tool that cannot start is reported at once.
    ''' </summary>
    Private Sub ToggleAddinHook2Word()
        ' A Tag of "1" means the add-in is currently hooked, so this click removes it; any other
        ' Tag installs it.
        Dim remove As Boolean = tsmiAddInWordRibbon.Tag = "1"
        Dim vstoPath As String = IO.Path.Combine(curDir, "WordRibbon", "WordAddin_NIC.vsto")
        ' With no .vsto file beside the program, the handler falls back to RegAsm with the same
        ' DLL that WPS uses, each direction getting its own Exited handler.
        If Not IO.File.Exists(vstoPath) Then
            If remove Then
                StartProcess4Addin(GetRegAsmPath(), "/u """ & GetAddinDllPath() & """", AddressOf Process4UnregisterDllWord_Exited)
            Else
                StartProcess4Addin(GetRegAsmPath(), "/codebase """ & GetAddinDllPath() & """", AddressOf Process4RegisterDllWord_Exited)
            End If
            Exit Sub
        End If
        ' The installer is looked up under the shared VSTO folder of Common Program Files. This
        ' path is used unchanged after a runtime download.
        Dim vstoInstaller As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles), "microsoft shared\VSTO\10.0\VSTOInstaller.exe")
        ' Removal skips the runtime check, so a missing installer shows up as a failure to start.
        If remove Then
            StartProcess4Addin(vstoInstaller, "/u """ & vstoPath & """ /s", AddressOf Process4UninstallVsto_Exited)
            Exit Sub
        End If
        ' When the installer is absent, the download form runs modally. Its vstorInstalled flag,
        ' set by Process4RunVstorInst_Exited, decides whether installation continues.
        If Not IO.File.Exists(vstoInstaller) Then
            vdForm = New VstorDownloadForm
            TadShowDialog(vdForm, Me, False)
            Dim vstorInstalled As Boolean = vdForm.vstorInstalled
            DisposeFormAndEmptySpace(vdForm)
            If Not vstorInstalled Then Exit Sub
        End If
        StartProcess4Addin(vstoInstaller, "/i """ & vstoPath & """ /s", AddressOf Process4InstallVsto_Exited)
    End Sub

    ''' <summary>
    ''' WPS loads the COM add-in: its DLL is registered or unregistered with RegAsm.
    ''' </summary>
    Private Sub ToggleAddinHook2Wps()
        If tsmiAddinWpsRibbon.Tag = "1" Then
            StartProcess4Addin(GetRegAsmPath(), "/u """ & GetAddinDllPath() & """", AddressOf Process4UnregisterDllWPS_Exited)
        Else
            StartProcess4Addin(GetRegAsmPath(), "/codebase """ & GetAddinDllPath() & """", AddressOf Process4RegisterDllWPS_Exited)
        End If
    End Sub

    ''' <summary>
    ''' Exited is raised only when EnableRaisingEvents is set before Start. The handler is attached
    ''' first, so even a process that exits at once reports through it. A start failure shows its
    ''' message, and no Exited handler runs.
    ''' </summary>
    Private Sub StartProcess4Addin(ByVal fileName As String, ByVal args As String, ByVal exitedHandler As EventHandler)
        Dim proc As New Process()
        Try
            proc.StartInfo = New ProcessStartInfo(fileName, args)
            proc.EnableRaisingEvents = True
            AddHandler proc.Exited, exitedHandler
            proc.Start()
        Catch ex As Exception
            MessageBox.Show(ex.Message, My.Resources.TadStrings.msgPrompt, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End Try
    End Sub

    ''' <summary>
    ''' RegAsm is taken from the directory of the runtime this program is running on.
    ''' </summary>
    Private Function GetRegAsmPath() As String
        Return IO.Path.Combine(Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory(), "RegAsm.exe")
    End Function

    ''' <summary>
    ''' The add-in DLL is expected in the WordRibbon folder under curDir, beside the .vsto.
    ''' </summary>
    Private Function GetAddinDllPath() As String
        Return IO.Path.Combine(curDir, "WordRibbon", "WordAddin_NIC.dll")
    End Function

    ''' <summary>
    ''' The VSTO installer (HKCU) and RegistryGen's .reg (HKLM) register the add-in as
    ''' WordAddin_NIC; the registered COM add-in is WordAddin_NIC.Connect, the key the add-in
    ''' itself reads, which Word loads as well.
    ''' </summary>
    Private Function CheckRegistry4WordAddInNIC() As Boolean
        ' The last term makes a COM registration count as a Word installation as well.
        Return RegKeyExists(Registry.CurrentUser, "Software\Microsoft\Office\Word\Addins\WordAddin_NIC") OrElse
            RegKeyExists(Registry.LocalMachine, "SOFTWARE\Microsoft\Office\Word\Addins\WordAddin_NIC") OrElse
            CheckRegistry4WpsAddInNIC()
    End Function

    Private Function CheckRegistry4WpsAddInNIC() As Boolean
        ' Only HKCU is checked for the COM add-in key.
        Return RegKeyExists(Registry.CurrentUser, "Software\Microsoft\Office\Word\Addins\WordAddin_NIC.Connect")
    End Function

    ''' <summary>
    ''' OpenSubKey returns Nothing for a missing key, and any exception while opening counts as
    ''' missing. Using closes a key that was found.
    ''' </summary>
    Private Function RegKeyExists(ByVal root As RegistryKey, ByVal subKey As String) As Boolean
        Try
            Using key As RegistryKey = root.OpenSubKey(subKey)
                Return Not IsNothing(key)
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The menu item names the target the program is not on now, in English or Chinese depending on
    ''' enVersion.
    ''' </summary>
    Private Sub UpdateText4SwitchWord2Wps()
        If enVersion Then
            tsmiSwitchWord2Wps2.Text = IIf(wpsVersion, "Switch to Word version", "Switch to WPS version")
        Else
            tsmiSwitchWord2Wps2.Text = IIf(wpsVersion, "切换到 Word版", "切换到 WPS版")
        End If
    End Sub

    ''' <summary>
    ''' An empty newest-version string is treated as already up to date and reported with the prompt
    ''' title instead of the info title.
    ''' </summary>
    Private Sub tsmiCheckUpdate_Click(sender As Object, e As EventArgs) Handles tsmiCheckUpdate.Click

        Dim newestVersion As String
        newestVersion = GetNewestVersion()
        If newestVersion = "" Then
            TadShowMsg(My.Resources.TadStrings.msgVersionAlreadyNewest, My.Resources.TadStrings.msgPrompt, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Nothing)
            Exit Sub
        End If

        Dim prodVer As String
        prodVer = GetProdVer()
        ' Versions are compared part by part as numbers, so "1.10" is newer than "1.9".
        If New Version(newestVersion) > New Version(prodVer) Then
            If Me.TadShowMsg(My.Resources.TadStrings.msgVersionCurrent + prodVer + vbCrLf + My.Resources.TadStrings.msgVersionNewest + newestVersion + vbCrLf + vbCrLf + My.Resources.TadStrings.msgVersionIfUpdateOrNot, My.Resources.TadStrings.msgConfirm, MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk, Nothing) = DialogResult.Yes Then
                ' DeleteUpdater2 runs before the download form is created, ahead of downloading
                ' the new version.
                DeleteUpdater2()
                Dim updform As New UpdaterDownloadForm(newestVersion)
                ' msgShowing stays True while the update dialog is open; cmsNotifyIcon_Opening
                ' cancels the tray menu during that time.
                msgShowing = True
                TadShowDialog(updform, Me, True)
                msgShowing = False
            End If
        Else
            TadShowMsg(My.Resources.TadStrings.msgVersionAlreadyNewest, My.Resources.TadStrings.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Nothing)
        End If
    End Sub

    Private Sub tsmiReleaseNote_Click(sender As Object, e As EventArgs) Handles tsmiReleaseNote.Click
        Dim prodVer = System.Windows.Forms.Application.ProductVersion
        If prodVer.EndsWith(".0") Then prodVer = prodVer.Substring(0, prodVer.Length - 2)
        If enVersion Then
            Process.Start(urlHome + "/prod_nic/en/release_notes/release_notes_" + prodVer + ".html")
        Else
            Process.Start(urlHome + "/prod_nic/ch/release_notes/release_notes_" + prodVer + ".html")
        End If

    End Sub

    ''' <summary>
    ''' Runs on the process's thread once VSTOInstaller exits. Success is judged from the registry
    ''' keys, not the exit code, and a failure offers to open a help page.
    ''' </summary>
    Private Sub Process4InstallVsto_Exited(sender As Object, e As EventArgs)
        SetCulture()
        CheckForIllegalCrossThreadCalls = False
        If CheckRegistry4WordAddInNIC() Then
            TadShowMsg(My.Resources.TadStrings.msgVstoAddinInstallSuccessWord, My.Resources.TadStrings.msgInfoWord, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
        Else
            If TadShowMsg(My.Resources.TadStrings.msgVstoAddinInstallFail, My.Resources.TadStrings.msgInfoWord, MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk, Me) = DialogResult.Yes Then
                Process.Start("https://zhuanlan.zhihu.com/p/506003957")
            End If
        End If
        CheckForIllegalCrossThreadCalls = True
    End Sub

    ''' <summary>
    ''' The inverse test: the uninstall counts as done when none of the checked keys is left.
    ''' </summary>
    Private Sub Process4UninstallVsto_Exited(sender As Object, e As EventArgs)
        SetCulture()
        CheckForIllegalCrossThreadCalls = False
        If Not CheckRegistry4WordAddInNIC() Then
            TadShowMsg(My.Resources.TadStrings.msgVstoAddinUninstallSuccessWord, My.Resources.TadStrings.msgInfoWord, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
        Else
            TadShowMsg(My.Resources.TadStrings.msgVstoAddinUninstallFailWord, My.Resources.TadStrings.msgInfoWord, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
        End If
        CheckForIllegalCrossThreadCalls = True
    End Sub

    ''' <summary>
    ''' Shown as soon as the RegAsm process exits, whatever its result.
    ''' </summary>
    Private Sub Process4RegisterDllWPS_Exited(sender As Object, e As EventArgs)
        SetCulture()
        CheckForIllegalCrossThreadCalls = False
        TadShowMsg(My.Resources.TadStrings.msgVstoAddinInstallSuccessWPS, My.Resources.TadStrings.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
        CheckForIllegalCrossThreadCalls = True
    End Sub

    Private Sub Process4UnregisterDllWPS_Exited(sender As Object, e As EventArgs)
        SetCulture()
        CheckForIllegalCrossThreadCalls = False
        TadShowMsg(My.Resources.TadStrings.msgVstoAddinUninstallSuccessWPS, My.Resources.TadStrings.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
        CheckForIllegalCrossThreadCalls = True
    End Sub

    ''' <summary>
    ''' Word counterpart of the DLL registration message, also shown whatever the result.
    ''' </summary>
    Private Sub Process4RegisterDllWord_Exited(sender As Object, e As EventArgs)
        SetCulture()
        CheckForIllegalCrossThreadCalls = False
        TadShowMsg(My.Resources.TadStrings.msgVstoAddinInstallSuccessWord, My.Resources.TadStrings.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
        CheckForIllegalCrossThreadCalls = True
    End Sub

    Private Sub Process4UnregisterDllWord_Exited(sender As Object, e As EventArgs)
        SetCulture()
        CheckForIllegalCrossThreadCalls = False
        TadShowMsg(My.Resources.TadStrings.msgVstoAddinUninstallSuccessWord, My.Resources.TadStrings.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
        CheckForIllegalCrossThreadCalls = True
    End Sub

    ''' <summary>
    ''' Runs on the installer's thread and marks the download form as finished. vstorInstalled is
    ''' what ToggleAddinHook2Word reads after that form closes, and the cancel button becomes an
    ''' enabled OK button.
    ''' </summary>
    Private Sub Process4RunVstorInst_Exited(sender As Object, e As EventArgs)
        SetCulture()
        CheckForIllegalCrossThreadCalls = False
        With vdForm
            .vstorInstalling = False
            .vstorInstalled = True
            .CompleteVstorInst()
            .btnCancel.Enabled = True
            If enVersion Then
                .btnCancel.Text = "OK"
            Else
                .btnCancel.Text = "确定"
            End If
        End With
        CheckForIllegalCrossThreadCalls = True
    End Sub

    ''' <summary>
    ''' Pressing a separator would normally close its drop-down. This attaches a handler that
    ''' cancels the next close of that drop-down.
    ''' </summary>
    Private Sub ToolStripSeparator_MouseDown(sender As Object, e As MouseEventArgs) Handles ToolStripSeparator8.MouseDown, ToolStripSeparator22.MouseDown
        Dim sp = CType(sender, ToolStripSeparator)
        Dim tssParent = CType(sp.GetCurrentParent, ToolStripDropDown)

        AddHandler tssParent.Closing, AddressOf Me.tssParent_DropDownClosing
    End Sub

    Private Sub tssParent_DropDownClosing(sender As Object, e As ToolStripDropDownClosingEventArgs)
        ' The close is cancelled once, and the handler then detaches itself, so later closes go
        ' through normally.
        e.Cancel = True
        Dim tssDp = CType(sender, ToolStripDropDown)
        RemoveHandler tssDp.Closing, AddressOf Me.tssParent_DropDownClosing
    End Sub

    ''' <summary>
    ''' Toggles wpsVersion, refreshes the dependent text, saves the choice to the MRU file and
    ''' reports the switch. The drawer is closed before the switch and reopened afterwards, but only
    ''' when bWdObjActive is False.
    ''' </summary>
    Private Sub tsmiSwitchWord2Wps_Click(sender As Object, e As EventArgs) Handles tsmiSwitchWord2Wps2.Click

        Dim bWdObjActive As Boolean
        ' bWdObjActive is True only when the program is neither registered nor in trial; in that
        ' case the drawer is left alone.
        If Not Me.Registered AndAlso Not Me.TryIt Then
            bWdObjActive = True
        Else
            bWdObjActive = False
        End If

        wpsVersion = Not wpsVersion

        Dim msgText As String
        Dim verText As String
        If enVersion Then
            msgText = "TAD has been switched to "
            verText = IIf(wpsVersion, "WPS version", "Word version")
        Else
            msgText = "成功切换到 "
            verText = IIf(wpsVersion, "WPS版", "Word版")
        End If

        If Not bWdObjActive AndAlso bDrawerOpen Then Me.CloseDrawer()

        ' An open insertion form gets its text and tooltips rebuilt, so they show the new target.
        If Not IsNothing(cniForm) Then
            With cniForm
                .UpdateMyText()
                .SetTooltip4Btns()
                .SetTooltip4Tsmis()
            End With
        End If

        UpdateText4SwitchWord2Wps()
        UpdateMruXmlFileWpsVersion(wpsVersion)

        Dim msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        TadShowMsg(msgText + verText, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)

        If Not bWdObjActive Then
            ' The OLE message filter is registered only around DrawerOpenPrepared and revoked
            ' before the drawer opens.
            OleMessageFilter.Register()
            Dim drawerPrepared = DrawerOpenPrepared(ArrFontNames, False)
            OleMessageFilter.Revoke()
            If drawerPrepared Then OpenDrawer()
        End If
    End Sub

    ''' <summary>
    ''' Opening the tray menu is cancelled while msgShowing is set. The circled-number item is
    ''' disabled while an insertion form exists, and its tooltip then starts with the reason.
    ''' </summary>
    Private Sub cmsNotifyIcon_Opening(sender As Object, e As CancelEventArgs) Handles cmsNotifyIcon.Opening
        If msgShowing Then
            e.Cancel = True
            Exit Sub
        End If

        If IsNothing(cniForm) Then
            tsmiCircledNum.Enabled = True
            tsmiCircledNum.ToolTipText = My.Resources.TadStrings.tttCircledNum
        Else
            tsmiCircledNum.Enabled = False
            tsmiCircledNum.ToolTipText = My.Resources.TadStrings.msgCircledNumInsFormAlreadyOpened + vbCrLf + My.Resources.TadStrings.tttCircledNum
        End If
    End Sub

    Private Sub tsmiReg_Click(sender As Object, e As EventArgs) Handles tsmiReg.Click
        Dim msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)

        ' Registration is offered only to unregistered users who are not in RegWhileTryIt, and
        ' only one registration form at a time.
        If Registered OrElse RegWhileTryIt Then
            TadShowMsg(My.Resources.TadStrings.msgAlreadyReged, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
        Else

            If IsNothing(regTryForm) Then
                ' registeringWhileTry is set before the form is built and shown, so it is already
                ' set while the form runs.
                registeringWhileTry = True
                regTryForm = New RegistrationTrialForm("", "", "")
                TadShowDialog(regTryForm, Me, False)
                Me.DisposeFormAndEmptySpace(regTryForm)
            Else
                TadShowMsg(My.Resources.TadStrings.msgRegistrationTrialFormAlreadyOpened, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
            End If

        End If
    End Sub

    Private Sub tsmiLidLogin_Click(sender As Object, e As EventArgs) Handles tsmiLidLogin.Click

    End Sub

    ''' <summary>
    ''' DrawerOpenPrepared runs inside the OLE message filter. Only when it succeeds is the
    ''' foreground window recorded, the drawer opened and the insertion form shown modally; the form
    ''' is disposed once it closes.
    ''' </summary>
    Private Sub tsmiCircledNum_Click(sender As Object, e As EventArgs) Handles tsmiCircledNum.Click
        OleMessageFilter.Register()
        Dim drawerPrepared = DrawerOpenPrepared(ArrFontNames, True)
        OleMessageFilter.Revoke()
        If drawerPrepared Then
            fgHwndB4PopUp = GetForegroundWindow()

            OpenDrawer()
            cniForm = New CircledNumInsForm
            TadShowDialog(cniForm, Me, False)
            Me.DisposeFormAndEmptySpace(cniForm)
        End If
    End Sub

    ''' <summary>
    ''' Opens an introduction web page; a failure to launch it is shown as an error. The next two
    ''' handlers do the same for other pages.
    ''' </summary>
    Private Sub tsmiIntroTAD_Click(sender As Object, e As EventArgs) Handles tsmiIntroTAD.Click
        Try
            Process.Start("https://www.quatevia.com/prod_nic/ch/resources/intro_tad.asp")
        Catch ex As Exception
            MessageBox.Show(ex.Message, My.Resources.TadStrings.msgException, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub tsmiIntroPWS_Click(sender As Object, e As EventArgs) Handles tsmiIntroPWS.Click
        Try
            Process.Start("https://www.quatevia.com/prod_nic/ch/resources/intro_pws.asp")
        Catch ex As Exception
            MessageBox.Show(ex.Message, My.Resources.TadStrings.msgException, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub tsmiIntroTMK_Click(sender As Object, e As EventArgs) Handles tsmiIntroTMK.Click
        Try
            Process.Start("https://www.quatevia.com/prod_nic/ch/resources/intro_tmk.asp")
        Catch ex As Exception
            MessageBox.Show(ex.Message, My.Resources.TadStrings.msgException, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Closes an open insertion form. The cross-thread check is off around Close so the call can
    ''' come from a thread other than the form's own.
    ''' </summary>
    Private Sub wdObj_Quit()
        CheckForIllegalCrossThreadCalls = False
        If Not IsNothing(cniForm) Then cniForm.Close()
        CheckForIllegalCrossThreadCalls = True
    End Sub
End Class
#End If
