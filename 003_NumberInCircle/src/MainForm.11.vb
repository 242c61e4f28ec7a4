' Extends the main form with helpers for an add-in that drives a word processor through wdObj to
' insert circled numbers and notes and to edit styles. Most document commands use one bracket: a
' pre step opens a named custom undo record and/or turns off screen updating or registers the OLE
' message filter, the work runs, then the matching post step reverses those settings and
' reactivates the application. The Try-wrapped commands run the post step with False on failure,
' so the bracket is still closed. Other helpers gate large numbers behind registration, manage a
' low-level mouse hook, set the UI culture, build regex fragments, toggle quick styles and show
' messages and dialogs, dropping the owner window when created4mRibbon is set.
Option Explicit On
Imports System.Threading
Imports System.Management
Imports System.Text.RegularExpressions
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Word

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "Low Level MOUSE Keyboard Hooks Related"
    Private Sub InstallMouseHook()
        ' Installs only when no hook is held, so repeated calls do not stack hooks.
        If mouseHookId = IntPtr.Zero Then
            With Diagnostics.Process.GetCurrentProcess
                ' Low-level hooks take the current process's module handle and thread id 0.
                ' mouseHookProcDelegate must stay referenced for as long as the hook is installed,
                ' or the callback can be collected.
                mouseHookId = SetWindowsHookEx(WH_MOUSE_LL, mouseHookProcDelegate, GetModuleHandle(.MainModule.ModuleName), 0)
            End With
            ' On failure the handle stays IntPtr.Zero, so a later call will try to install again.
            If mouseHookId = IntPtr.Zero Then
                TadShowMsg(My.Resources.TadStrings.msgFailed2CreateMouseHook, My.Resources.TadStrings.msgException, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If
    End Sub

    Private Sub UninstallMouseHook()
        ' The handle is reset after unhooking so InstallMouseHook can install a fresh hook later.
        If mouseHookId <> IntPtr.Zero Then
            UnhookWindowsHookEx(mouseHookId)
            mouseHookId = IntPtr.Zero
        End If
    End Sub

    ''' <summary>
    ''' No mouse hook is installed when created4mRibbon is set; UnregHooks checks the same flag so
    ''' install and removal stay paired.
    ''' </summary>
    Friend Sub RegHooks()
        If Not created4mRibbon Then InstallMouseHook()
    End Sub

    Friend Sub UnregHooks()
        If Not created4mRibbon Then UninstallMouseHook()
    End Sub
#End Region

    ''' <summary>
    ''' Allows only one options form at a time: while cnoForm is non-Nothing, the user is told it is
    ''' already open and the existing form is used as the message owner. Another form can open only
    ''' after cnoForm is set back to Nothing.
    ''' </summary>
    Public Sub AddinCircledNumOptions()
        If Not IsNothing(cnoForm) Then
            Dim promptWho As Object = IIf(wpsVersion, My.Resources.TadStrings.msgPromptWPS, My.Resources.TadStrings.msgPromptWord)
            MessageBox.Show(cnoForm, _
                            My.Resources.TadStrings.msgCircledNumInsFormAlreadyOpened, promptWho, _
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        cnoForm = New CircledNumOptionsForm
        cnoForm.Show()
    End Sub

    ''' <summary>
    ''' Unregistered use is limited to numbers up to 20: for example, 21 shows the notice and
    ''' returns False, while 20 returns True. Either Registered or RegWhileTryIt lifts the limit.
    ''' </summary>
    Friend Function CheckValid4CircledNumInsertion(ByVal num As Integer) As Boolean
        If num > 20 AndAlso Not Registered AndAlso Not RegWhileTryIt Then
            Dim promptWho As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
            TadShowMsg(My.Resources.TadStrings.msgLargerThenTenActiveAfterRegistered, _
                       promptWho, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same gate as CheckValid4CircledNumInsertion but with a limit of 10, so 11 is refused when
    ''' unregistered, and with its own notice text.
    ''' </summary>
    Friend Function CheckValid4FntCircledNumInsertion(ByVal num As Integer) As Boolean
        If num > 10 AndAlso Not Registered AndAlso Not RegWhileTryIt Then
            Dim promptWho As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
            TadShowMsg(My.Resources.TadStrings.msgLargerThenTenFntActiveAfterRegistered, _
                       promptWho, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Same limit of 10 as the footnote check, with a separate message.
    ''' </summary>
    Friend Function CheckValid4EntCircledNumInsertion(ByVal num As Integer) As Boolean
        If num > 10 AndAlso Not Registered AndAlso Not RegWhileTryIt Then
            Dim promptWho As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
            TadShowMsg(My.Resources.TadStrings.msgLargerThenTenEntActiveAfterRegistered, _
                       promptWho, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Copies the keys of dicFontSize in enumeration order. With no keys, cnt is 0 and ReDim
    ''' arr(-1) yields an empty array rather than Nothing.
    ''' </summary>
    Friend Function GetFontSizesAsArray() As String()
        Dim cnt, i As Integer
        Dim arr() As String
        Dim fs As String
        With dicFontSize
            cnt = .Keys.Count
            ReDim arr(cnt - 1)
            i = 0
            For Each fs In .Keys
                arr(i) = fs
                i += 1
            Next
        End With
        Return arr
    End Function

    ''' <summary>
    ''' Copies TAD.mf.ArrFontNames into a plain array, in the order the collection enumerates. An
    ''' empty collection gives a zero-length array.
    ''' </summary>
    Friend Function GetFontNamesAsArray() As String()
        Dim cnt, i As Integer
        Dim arr() As String
        Dim fn As String
        With TAD.mf
            cnt = .ArrFontNames.Count
            ReDim arr(cnt - 1)
            i = 0
            For Each fn In .ArrFontNames
                arr(i) = fn
                i += 1
            Next
        End With
        Return arr
    End Function

    ''' <summary>
    ''' Array.IndexOf uses default string equality, so the name must match an entry in fontNames
    ''' exactly, including case.
    ''' </summary>
    Friend Function CheckFontNameExist(ByVal fn As String) As Boolean
        If Array.IndexOf(fontNames, fn) = -1 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Ends the current custom undo record but saves its name in curRecordName, so
    ''' CustomRecordResume can reopen a record under the same name. Pause must come first in the
    ''' pair. Both steps do nothing in the WPS version.
    ''' </summary>
    Private Sub CustomRecordPause()
        If wpsVersion Then Exit Sub
        curRecordName = wdObj.UndoRecord.CustomRecordName
        wdObj.UndoRecord.EndCustomRecord()
    End Sub

    Private Sub CustomRecordResume()
        If wpsVersion Then Exit Sub
        wdObj.UndoRecord.StartCustomRecord(curRecordName)
    End Sub

    ''' <summary>
    ''' Only two UI cultures are used: en-US when enVersion is set, otherwise zh-CN. Resource
    ''' lookups on this thread follow this choice.
    ''' </summary>
    Private Sub SetCulture()
        If enVersion Then
            Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("en-US")
        Else
            Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("zh-CN")
        End If
    End Sub

    ''' <summary>
    ''' Overload for another thread, typically set before that thread starts so its resource lookups
    ''' use the same culture as the caller.
    ''' </summary>
    Private Sub SetCulture(ByRef t As Thread)
        If enVersion Then
            t.CurrentUICulture = New Globalization.CultureInfo("en-US")
        Else
            t.CurrentUICulture = New Globalization.CultureInfo("zh-CN")
        End If
    End Sub

    ''' <summary>
    ''' CurTemplateSetupID must be a valid index into ThesisTemplateSetups.
    ''' </summary>
    Friend Function GetCurTS() As ModTypeDef.TemplateSetup
        Return ThesisTemplateSetups(CurTemplateSetupID)
    End Function

    ''' <summary>
    ''' Toggling field codes uses the no-undo bracket: screen updating is off and the message filter
    ''' is registered during the toggle, then reversed. There is no custom undo record and no Try.
    ''' </summary>
    Friend Sub CommitToggleFieldCodes()
        If Not IsWdObjActive() Then Exit Sub
        preTadNoUndo()
        ToggleFieldCodes()
        postTadNoUndo(True)
    End Sub

    ''' <summary>
    ''' The caption is picked before preTad so it is ready for the Catch. On failure the exception
    ''' text is shown and postTad(False) still closes the undo record and restores screen updating.
    ''' </summary>
    Friend Sub CommitNoteDel()
        If Not IsWdObjActive() Then Exit Sub
        Dim promptWho As Object = IIf(TAD.mf.wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        preTad("NIC_DeleteNote")
        Try
            NoteDel()
            postTad(True)
        Catch ex As Exception
            TadShowMsg(ex.Message, promptWho, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            postTad(False)
        End Try
    End Sub

    ''' <summary>
    ''' Jumping between notes does not change the document, so the no-undo bracket is used.
    ''' </summary>
    Friend Sub CommitNoteJump()
        If Not IsWdObjActive() Then Exit Sub
        preTadNoUndo()
        NoteJump()
        postTadNoUndo(True)
    End Sub

    ''' <summary>
    ''' Same pattern as CommitNoteDel: the insertion is grouped under the undo record
    ''' "NIC_InsertEndNote", and postTad runs on both success and failure.
    ''' </summary>
    Friend Sub CommitInsertEndNote(ByVal num As Integer)
        If Not IsWdObjActive() Then Exit Sub
        Dim promptWho As Object = IIf(TAD.mf.wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        preTad("NIC_InsertEndNote")
        Try
            InsertEndNoteCircledNum(num)
            postTad(True)
        Catch ex As Exception
            TadShowMsg(ex.Message, promptWho, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            postTad(False)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors CommitInsertEndNote for footnotes, under the undo record "NIC_InsertFootNote".
    ''' </summary>
    Friend Sub CommitInsertFootNote(ByVal num As Integer)
        If Not IsWdObjActive() Then Exit Sub
        Dim promptWho As Object = IIf(TAD.mf.wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        preTad("NIC_InsertFootNote")
        Try
            InsertFootNoteCircledNum(num)
            postTad(True)
        Catch ex As Exception
            TadShowMsg(ex.Message, promptWho, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            postTad(False)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the Commit methods, these wrappers do not check IsWdObjActive first. They use the
    ''' NoSetPopUpAllowed bracket pair and call its post step with False when the insertion throws.
    ''' </summary>
    Friend Sub BatchInsertCircledNumWrapper(ByVal num As Integer, ByVal superScript As Boolean, ByVal noNum As Boolean)
        Dim promptWho As Object = IIf(TAD.mf.wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        preTadNoSetPopUpAllowed("NIC_BatInsCircledNum")
        Try
            BatchInsertCircledNum(num, superScript, noNum)
            postTadNoSetPopUpAllowed(True)
        Catch ex As Exception
            TadShowMsg(ex.Message, promptWho, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            postTadNoSetPopUpAllowed(False)
        End Try
    End Sub

    ''' <summary>
    ''' seqField and seqName are passed unchanged to InsertCircledNum. The undo record name
    ''' "NIC_InsCircledNum" sets the label for the whole insertion.
    ''' </summary>
    Friend Sub InsertCircledNumWrapper(ByVal num As Integer, ByVal superScript As Boolean, ByVal noNum As Boolean, _
                                       ByVal seqField As Boolean, ByVal seqName As String)
        Dim promptWho As Object = IIf(TAD.mf.wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        preTadNoSetPopUpAllowed("NIC_InsCircledNum")
        Try
            InsertCircledNum(num, superScript, noNum, seqField, seqName)
            postTadNoSetPopUpAllowed(True)
        Catch ex As Exception
            TadShowMsg(ex.Message, promptWho, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            postTadNoSetPopUpAllowed(False)
        End Try
    End Sub

    ''' <summary>
    ''' Same wrapper pattern, for the variant that works with the current selection.
    ''' </summary>
    Friend Sub InsertCircleWithSelWrapper(ByVal num As Integer, ByVal superScript As Boolean, ByVal noNum As Boolean)
        Dim promptWho As Object = IIf(TAD.mf.wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        preTadNoSetPopUpAllowed("NIC_InsCircledNumWithSel")
        Try
            InsertCircledWithSel(num, superScript, noNum)
            postTadNoSetPopUpAllowed(True)
        Catch ex As Exception
            TadShowMsg(ex.Message, promptWho, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            postTadNoSetPopUpAllowed(False)
        End Try
    End Sub

    ''' <summary>
    ''' Switches the active window from field codes to field results only when codes are showing; it
    ''' never turns codes on.
    ''' </summary>
    Private Sub ToggleFields2Results()
        With wdObj.ActiveWindow.View
            If .ShowFieldCodes Then .ShowFieldCodes = False
        End With
    End Sub

    ''' <summary>
    ''' A selection whose Start equals End is an insertion point with no text selected.
    ''' </summary>
    Friend Function IsSelCollapsed() As Boolean
        With wdObj.Selection
            If .Start = .End Then Return True
        End With
        Return False
    End Function

    ''' <summary>
    ''' True only when the selection touches two or more paragraphs. A selection inside one
    ''' paragraph, or an insertion point, gives False.
    ''' </summary>
    Friend Function IsMultiParasSelected() As Boolean
        If wdObj.Selection.Paragraphs.Count > 1 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns the inside of a regex character class, without brackets, for numbering scheme ns.
    ''' Cases 0, 2, 3, 4 and 5 use hyphen ranges such as 0-9 or A-Z; cases 1 and 6 list each
    ''' character one by one. Any ns other than 0 to 6, including negatives, falls to the last list.
    ''' </summary>
    Private Function GetNumberMatchString(ByVal ns As Integer) As String
        Dim matchStr As String
        Select Case ns
            Case 0
                matchStr = "0-9"
            Case 1
                matchStr = "①②③④⑤⑥⑦⑧⑨⑩⑪⑫⑬⑭⑮⑯⑰⑱⑲⑳"
            Case 2
                matchStr = "Ⅰ-Ⅻ"
            Case 3
                matchStr = "ⅰ-ⅻ"
            Case 4
                matchStr = "A-Z"
            Case 5
                matchStr = "a-z"
            Case 6
                matchStr = "一二三四五六七八九十百千万零〇"
            Case Else
                matchStr = "壹贰叁肆伍陆柒捌玖拾佰仟零〇"
        End Select
        Return matchStr
    End Function

    ''' <summary>
    ''' Semicolons are removed before escaping, so they never reach the output even as escaped
    ''' characters.
    ''' </summary>
    Private Function PreprocessModi(ByVal modi As String) As String
        modi = RemoveSemiColon(modi)
        Return InsertBackSlash(modi)
    End Function

    ''' <summary>
    ''' Removes both the ASCII semicolon and the full-width semicolon (U+FF1B). Empty input returns
    ''' an empty string at once.
    ''' </summary>
    Private Function RemoveSemiColon(ByVal modi As String) As String
        If modi.Length = 0 Then Return ""
        modi = modi.Replace(";", "")
        Return modi.Replace("；", "")
    End Function

    ''' <summary>
    ''' Puts a backslash before every character so each one is taken literally. len is read before
    ''' the loop, and each insert lengthens the string by one, so the next original character sits
    ''' at 2*i. Example: "ab" becomes "\ab" at i=0, then "\a\b" at i=1.
    ''' </summary>
    Private Function InsertBackSlash(ByVal modi As String) As String
        If modi = "" Then Return ""
        Dim len As Integer = modi.Length
        For i As Integer = 0 To len - 1
            modi = modi.Insert(2 * i, "\")
        Next
        Return modi
    End Function

    ''' <summary>
    ''' Removes every run of ordinary spaces, no-break spaces (U+00A0) and ideographic spaces
    ''' (U+3000). Tabs and line breaks are kept.
    ''' </summary>
    Friend Function DelSpacesInText(ByVal txt As String) As String
        Dim rgx As New Regex("[ \u00A0\u3000]+")
        Return rgx.Replace(txt, "")
    End Function

    ''' <summary>
    ''' Reads the serial number from the SerialNumber element of mruObj.mruXElem. If that element is
    ''' missing, Element returns Nothing and .Value throws. A serial that matches the trial pattern
    ''' shows a non-expiring label; otherwise the date comes from CalcExpireDate4Purch.
    ''' </summary>
    Private Sub ShowAboutFormB4AddinStarted()
        Dim expireDate, sn As String
        With mruObj.mruXElem
            sn = .Element("SerialNumber").Value
        End With
        If ChkPattern4TrialSN(sn) Then
            expireDate = IIf(enVersion, "Never expire", "永久")
        Else
            expireDate = CalcExpireDate4Purch(sn)
        End If
        aboutForm = New AboutForm(expireDate)
        TadShowDialog(aboutForm)
        DisposeFormAndEmptySpace(aboutForm)
    End Sub

    ''' <summary>
    ''' Same as ShowAboutFormB4AddinStarted, but it uses the runtime TryIt flag and the rc value
    ''' instead of reading the stored serial.
    ''' </summary>
    Private Sub ShowAboutForm()
        Dim expireDate As String
        If TryIt Then
            expireDate = IIf(enVersion, "Never expire", "永久")
        Else
            expireDate = CalcExpireDate4Purch(rc)
        End If
        aboutForm = New AboutForm(expireDate)
        TadShowDialog(aboutForm)
        DisposeFormAndEmptySpace(aboutForm)
    End Sub

    ''' <summary>
    ''' Picks the order of the two bilingual caption labels. capPars must hold at least two entries.
    ''' (x + 1) Mod 2 switches 0 and 1, so with bilin.idxLbl1 = 1 it gives {1, 0}, or {0, 1} when
    ''' both positions are equal and nonzero. cursorMoveUp is only ever set to True (when both
    ''' positions are 0); otherwise it keeps the caller's value.
    ''' </summary>
    Private Function GetIndicesCapLbl(ByVal capPars() As ModTypeDef.CaptionParamsForFigAndTab, _
                                      ByVal bilin As ModTypeDef.BilinForFigAndTab, _
                                      ByRef cursorMoveUp As Boolean) As Integer()
        Dim idxLbl1, idxLbl2 As Integer
        Dim pos1 As Integer = capPars(0).pos
        Dim pos2 As Integer = capPars(1).pos
        If pos1 = pos2 Then
            If pos1 = 0 Then
                idxLbl1 = bilin.idxLbl1
                idxLbl2 = (idxLbl1 + 1) Mod 2
                cursorMoveUp = True
            Else
                idxLbl2 = bilin.idxLbl1
                idxLbl1 = (idxLbl2 + 1) Mod 2
            End If
        Else
            idxLbl1 = bilin.idxLbl1
            idxLbl2 = (idxLbl1 + 1) Mod 2
        End If
        Return New Integer() {idxLbl1, idxLbl2}
    End Function

#Region "Add/Delete Styles (Main)"
    ''' <summary>
    ''' Removes every non-built-in style of the active document from the quick style gallery. The
    ''' progress form and the status bar advance once per style, built-in or not, so progress ends
    ''' at cntStys.
    ''' </summary>
    Private Sub AddinCommitClearStyles()
        Dim stys As Styles = wdObj.ActiveDocument.Styles
        Dim cntStys As Integer = stys.Count
        Dim str As String = My.Resources.TadStrings.msgClearStylesOn
        Dim iniPrgsVal As Integer
        UpdateStatusBar(str, cntStys, iniPrgsVal)
        ShowPrgsForm(str, cntStys, False, True)
        For Each s As Style In stys
            If Not s.BuiltIn Then
                Try
                    ' Errors from a single style are ignored so one failing style does not stop
                    ' the loop.
                    s.QuickStyle = False
                Catch ex As Exception

                End Try
            End If
            UpdateStatusBar(str, cntStys, iniPrgsVal)
            prgsForm.IncrePrgs()
        Next
        prgsForm.Close()
        DisposeFormAndEmptySpace(prgsForm)
        Dim promptWho As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        ' The completion text stays on the status bar while the message box is open and is cleared
        ' only after it is dismissed.
        wdObj.StatusBar = My.Resources.TadStrings.msgClearStylesComplete
        TadShowMsg(My.Resources.TadStrings.msgClearStylesComplete, _
                   promptWho, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        wdObj.StatusBar = ""
    End Sub

    ''' <summary>
    ''' Same loop as AddinCommitClearStyles, but only the progress form shows progress; the status
    ''' bar is not used.
    ''' </summary>
    Private Sub CommitClearStyles()
        Dim stys As Styles = wdObj.ActiveDocument.Styles
        Dim cntStys As Integer = stys.Count
        ShowPrgsForm(My.Resources.TadStrings.msgClearStylesOn, cntStys, False, False)
        For Each s As Style In stys
            If Not s.BuiltIn Then
                Try
                    s.QuickStyle = False
                Catch ex As Exception

                End Try
            End If
            prgsForm.IncrePrgs()
        Next
        prgsForm.Close()
        DisposeFormAndEmptySpace(prgsForm)
        Dim promptWho As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        TadShowMsg(My.Resources.TadStrings.msgClearStylesComplete, _
                   promptWho, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
    End Sub
#End Region

#Region "Add/delete styles (Single)"

    ''' <summary>
    ''' Adds the style at the selection to the quick style gallery and reports its local name. Any
    ''' exception, including one from showing the message, is ignored and the user sees nothing.
    ''' </summary>
    Private Sub CommitAddStyle()
        Dim s As Style = wdObj.Selection.Style
        Try
            s.QuickStyle = True
            Dim msgBoxTxt As String = My.Resources.TadStrings.msgAddStyleDone _
                & vbCrLf & vbCrLf & s.NameLocal
            Dim promptWho As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
            ' From the ribbon the message box has no owner; otherwise this form owns it.
            If created4mRibbon Then
                MessageBox.Show(msgBoxTxt, promptWho, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                TadShowMsg(msgBoxTxt, promptWho, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reverse of CommitAddStyle: it clears QuickStyle, with the same silent error handling.
    ''' </summary>
    Private Sub CommitDeleteStyle()
        Dim s As Style = wdObj.Selection.Style
        Try
            s.QuickStyle = False
            Dim msgBoxTxt As String = My.Resources.TadStrings.msgDelStyleDone _
                & vbCrLf & vbCrLf & s.NameLocal
            Dim promptWho As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
            If created4mRibbon Then
                MessageBox.Show(msgBoxTxt, promptWho, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                TadShowMsg(msgBoxTxt, promptWho, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' An empty list counts as all Nothing and returns True.
    ''' </summary>
    Private Function IsAllNothing(ByVal frms As List(Of Form)) As Boolean
        Dim frm As System.Windows.Forms.Form
        For Each frm In frms
            If Not IsNothing(frm) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The owner is used only when one is given and created4mRibbon is False; otherwise the dialog
    ''' is shown with no owner.
    ''' </summary>
    Friend Function TadShowDialog(ByVal dialog As System.Windows.Forms.FileDialog, _
                                  Optional ByVal owner As System.Windows.Forms.IWin32Window = Nothing) _
    As System.Windows.Forms.DialogResult
        If IsNothing(owner) Then
            Return dialog.ShowDialog()
        Else
            If created4mRibbon Then
                Return dialog.ShowDialog()
            Else
                Return dialog.ShowDialog(owner)
            End If
        End If
    End Function

    ''' <summary>
    ''' Form overload with the same owner rule as the FileDialog overload.
    ''' </summary>
    Friend Function TadShowDialog(ByVal frm As System.Windows.Forms.Form, _
                                  Optional ByVal owner As System.Windows.Forms.IWin32Window = Nothing, _
                                  Optional ByVal setPopUpAllowed As Boolean = True) _
    As System.Windows.Forms.DialogResult
        If IsNothing(owner) Then
            Return frm.ShowDialog()
        Else
            If created4mRibbon Then
                Return frm.ShowDialog()
            Else
                Return frm.ShowDialog(owner)
            End If
        End If
    End Function

    Friend Function TadShowMsg(ByVal text As String, _
                               ByVal caption As String, _
                               ByVal buttons As MessageBoxButtons, _
                               ByVal icon As MessageBoxIcon, _
                               Optional ByVal owner As System.Windows.Forms.IWin32Window = Nothing) _
    As System.Windows.Forms.DialogResult
        ' msgShowing is True while the message box is open, so other code can tell a message is
        ' being shown.
        msgShowing = True
        If IsNothing(owner) Then
            TadShowMsg = MessageBox.Show(text, caption, buttons, icon)
        Else
            If created4mRibbon Then
                TadShowMsg = MessageBox.Show(text, caption, buttons, icon)
            Else
                TadShowMsg = MessageBox.Show(owner, text, caption, buttons, icon)
            End If
        End If
        msgShowing = False
    End Function

    Friend Sub AddinPostTadNoUndo(Optional ByVal activate As Boolean = False)
        If activate Then wdObj.Activate()
        wdObj.ScreenUpdating = True
    End Sub

    Friend Sub AddinPreTadNoUndo()
        wdObj.ScreenUpdating = False
    End Sub

    ''' <summary>
    ''' Closes the custom undo record but leaves screen updating as it is; it pairs with
    ''' AddinPreTadNoScreenUpdate.
    ''' </summary>
    Friend Sub AddinPostTadNoScreenUpdate(Optional ByVal activate As Boolean = False)
        If wpsVersion Then
            ' Val reads the leading number of the version string, so "16.0" gives 16. Undo records
            ' are used only from version 12 in WPS and from version 15 otherwise; older versions
            ' skip them.
            If Val(wdObj.Version) >= 12 Then
                wdObj.UndoRecord.EndCustomRecord()
            End If
        ElseIf Val(wdObj.Version) >= 15 Then
            wdObj.UndoRecord.EndCustomRecord()
        End If
        If activate Then ActivateWdObj(wdObj)
    End Sub

    Friend Sub AddinPreTadNoScreenUpdate(ByVal cmd As String)
        If wpsVersion Then
            If Val(wdObj.Version) >= 12 Then
                wdObj.UndoRecord.StartCustomRecord(cmd)
            End If
        ElseIf Val(wdObj.Version) >= 15 Then
            wdObj.UndoRecord.StartCustomRecord(cmd)
        End If
    End Sub

    ''' <summary>
    ''' Reverses AddinPreTad in the opposite order: screen updating is turned back on first, then
    ''' the undo record opened there is closed.
    ''' </summary>
    Friend Sub AddinPostTad(Optional ByVal activate As Boolean = False)
        wdObj.ScreenUpdating = True
        If wpsVersion Then
            If Val(wdObj.Version) >= 12 Then
                wdObj.UndoRecord.EndCustomRecord()
            End If
        ElseIf Val(wdObj.Version) >= 15 Then
            wdObj.UndoRecord.EndCustomRecord()
        End If
        If activate Then wdObj.Activate()
    End Sub

    ''' <summary>
    ''' The undo record starts before screen updating is turned off; AddinPostTad reverses both
    ''' steps.
    ''' </summary>
    Friend Sub AddinPreTad(ByVal cmd As String)
        If wpsVersion Then
            If Val(wdObj.Version) >= 12 Then
                wdObj.UndoRecord.StartCustomRecord(cmd)
            End If
        ElseIf Val(wdObj.Version) >= 15 Then
            wdObj.UndoRecord.StartCustomRecord(cmd)
        End If
        wdObj.ScreenUpdating = False
    End Sub

    ''' <summary>
    ''' Same steps as AddinPreTad. The command name is optional and defaults to an empty string.
    ''' Despite the name, no OLE message filter is registered here.
    ''' </summary>
    Friend Sub preTadNoOle(Optional ByVal cmd As String = "")
        If wpsVersion Then
            If Val(wdObj.Version) >= 12 Then
                wdObj.UndoRecord.StartCustomRecord(cmd)
            End If
        ElseIf Val(wdObj.Version) >= 15 Then
            wdObj.UndoRecord.StartCustomRecord(cmd)
        End If
        wdObj.ScreenUpdating = False
    End Sub

    ''' <summary>
    ''' Unlike AddinPostTad, this activates the application by default.
    ''' </summary>
    Friend Sub postTadNoOle(Optional ByVal activate As Boolean = True)
        wdObj.ScreenUpdating = True
        If wpsVersion Then
            If Val(wdObj.Version) >= 12 Then
                wdObj.UndoRecord.EndCustomRecord()
            End If
        ElseIf Val(wdObj.Version) >= 15 Then
            wdObj.UndoRecord.EndCustomRecord()
        End If
        If activate Then ActivateWdObj(wdObj)
    End Sub

    ''' <summary>
    ''' Only registers the OLE message filter. postTadNoUndoNoScreenUpdate must follow so the filter
    ''' is revoked.
    ''' </summary>
    Friend Sub preTadNoUndoNoScreenUpdate()
        OleMessageFilter.Register()
    End Sub

    ''' <summary>
    ''' bSetFG selects ActivateWdObj2 when True and ActivateWdObj when False.
    ''' </summary>
    Friend Sub postTadNoUndoNoScreenUpdate(Optional ByVal bSetFG As Boolean = True)
        OleMessageFilter.Revoke()
        If bSetFG Then
            ActivateWdObj2(wdObj)
        Else
            ActivateWdObj(wdObj)
        End If
    End Sub

    ''' <summary>
    ''' The filter is registered before screen updating is turned off. postTadNoUndo turns updating
    ''' back on before revoking the filter.
    ''' </summary>
    Friend Sub preTadNoUndo()
        OleMessageFilter.Register()
        wdObj.ScreenUpdating = False
    End Sub

    Friend Sub postTadNoUndo(Optional ByVal bSetFG As Boolean = True)
        wdObj.ScreenUpdating = True
        OleMessageFilter.Revoke()
        If bSetFG Then
            ActivateWdObj2(wdObj)
        Else
            ActivateWdObj(wdObj)
        End If
    End Sub
End Class
