' Runs the circled-number commands on Word endnote and footnote marks inside a common frame. Each
' Commit routine opens the frame with preTad, which starts an undo group and pauses screen
' updating, then runs a worker that circles, sorts or removes circles. It closes the frame with
' postTad in a Finally block and reports the result in a message box. Workers size the shared
' progress form prgsForm from the note count and skip it when nothing needs doing, and the Commit
' routines treat prgsForm being Nothing afterwards as that case. The other helpers turn a range
' into a field, find the field around a range and centre the baseline of note paragraphs.
Option Explicit On
Imports Microsoft.Office.Core
Imports TAD
Imports Word = Microsoft.Office.Interop.Word
Imports TadCommonModule

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Disable Warning IDE1006 ' 命名样式
#Enable Warning IDE1006 ' 命名样式
#Disable Warning IDE0044 ' 添加只读修饰符
#Enable Warning IDE0044 ' 添加只读修饰符
#Disable Warning IDE0044 ' 添加只读修饰符
#Enable Warning IDE0044 ' 添加只读修饰符

    ''' <summary>
    ''' Opens a command frame like preTad but leaves ScreenUpdating alone, so the user sees the
    ''' document change while the command runs; pair it with postTadNoScreenUpdate.
    ''' </summary>
    Friend Sub preTadNoScreenUpdate(Optional ByVal cmd As String = "")
        OleMessageFilter.Register()
        If wpsVersion Then
            ' The undo grouping needs a minimum version, 12 when wpsVersion is set and 15
            ' otherwise. Val reads the leading number of the version string, so "16.0" gives 16
            ' and a record is started; below the threshold, each edit stays a separate undo step.
            If Val(wdObj.Version) >= 12 Then
                wdObj.UndoRecord.StartCustomRecord(cmd)
            End If
        Else
            If Val(wdObj.Version) >= 15 Then
                wdObj.UndoRecord.StartCustomRecord(cmd)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes a frame opened by preTadNoScreenUpdate: it ends the same undo record under the same
    ''' version thresholds, revokes the message filter registered by the pre routine and, unless
    ''' activate is False, brings the editor window forward.
    ''' </summary>
    Friend Sub postTadNoScreenUpdate(Optional ByVal activate As Boolean = True)
        If wpsVersion Then
            If Val(wdObj.Version) >= 12 Then
                wdObj.UndoRecord.EndCustomRecord()
            End If
        Else
            If Val(wdObj.Version) >= 15 Then
                wdObj.UndoRecord.EndCustomRecord()
            End If
        End If
        OleMessageFilter.Revoke()
        If activate Then ActivateWdObj2(wdObj)
    End Sub

    ''' <summary>
    ''' Opening half of the frame used by every Commit routine here. It registers the message
    ''' filter, starts an undo record named by cmd (for example "NIC_CircleEndnotes") and turns
    ''' ScreenUpdating off; postTad must follow to undo each of these steps.
    ''' </summary>
    Friend Sub preTad(Optional ByVal cmd As String = "")
        OleMessageFilter.Register()
        If wpsVersion Then
            If Val(wdObj.Version) >= 12 Then
                wdObj.UndoRecord.StartCustomRecord(cmd)
            End If
        Else
            If Val(wdObj.Version) >= 15 Then
                wdObj.UndoRecord.StartCustomRecord(cmd)
            End If
        End If
        wdObj.ScreenUpdating = False
    End Sub

    ''' <summary>
    ''' Closing half of preTad, undoing its steps in reverse order. The Commit routines call it from
    ''' Finally with activate False, so a failing worker still restores screen updating and the undo
    ''' record, and the window is activated only after the message box has closed.
    ''' </summary>
    Friend Sub postTad(Optional ByVal activate As Boolean = True)
        wdObj.ScreenUpdating = True
        If wpsVersion Then
            If Val(wdObj.Version) >= 12 Then
                wdObj.UndoRecord.EndCustomRecord()
            End If
        Else
            If Val(wdObj.Version) >= 15 Then
                wdObj.UndoRecord.EndCustomRecord()
            End If
        End If
        OleMessageFilter.Revoke()
        If activate Then ActivateWdObj2(wdObj)
    End Sub

    ''' <summary>
    ''' Its body is identical to preTad; pair it with postTadNoSetPopUpAllowed.
    ''' </summary>
    Friend Sub preTadNoSetPopUpAllowed(Optional ByVal cmd As String = "")
        OleMessageFilter.Register()
        If wpsVersion Then
            If Val(wdObj.Version) >= 12 Then
                wdObj.UndoRecord.StartCustomRecord(cmd)
            End If
        Else
            If Val(wdObj.Version) >= 15 Then
                wdObj.UndoRecord.StartCustomRecord(cmd)
            End If
        End If
        wdObj.ScreenUpdating = False
    End Sub

    Friend Sub postTadNoSetPopUpAllowed(Optional ByVal activate As Boolean = True)
        wdObj.ScreenUpdating = True
        If wpsVersion Then
            If Val(wdObj.Version) >= 12 Then
                wdObj.UndoRecord.EndCustomRecord()
            End If
        Else
            If Val(wdObj.Version) >= 15 Then
                wdObj.UndoRecord.EndCustomRecord()
            End If
        End If
        OleMessageFilter.Revoke()
        If activate Then ActivateWdObj2(wdObj)
    End Sub
    ''' <summary>
    ''' Refreshes only REF fields in the active document's Fields collection, so cross-references
    ''' show current values after their targets change; other field types keep their last result.
    ''' </summary>
    Private Sub UpdateFieldsOfRefType()
        Dim fld As Word.Field
        For Each fld In wdObj.ActiveDocument.Fields
            If fld.Type = Word.WdFieldType.wdFieldRef Then
                fld.Update()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Shows the action with a percentage from the shared counters iSbarPrgs and iSbarPrgsMax, then
    ''' advances iSbarPrgs. The percentage is taken before the increment, so with a maximum of 4 the
    ''' calls show 0, 25, 50 and 75 percent. The maximum must not be zero.
    ''' </summary>
    Private Sub UpdateStatusBar2(ByVal action As String)
        wdObj.StatusBar = action & " " & CInt(100 * iSbarPrgs / iSbarPrgsMax) & "%"
        iSbarPrgs += 1
    End Sub
    ''' <summary>
    ''' Same as UpdateStatusBar2, but the caller supplies the maximum and owns the counter, which is
    ''' passed ByRef so the increment reaches the caller. With max 3 the second call shows
    ''' CInt(33.33) = 33 percent.
    ''' </summary>
    Private Sub UpdateStatusBar(ByVal action As String, ByVal max As Integer, ByRef prgs As Integer)
        wdObj.StatusBar = action & " " & CInt(100 * prgs / max) & "%"
        prgs += 1
    End Sub
    ''' <summary>
    ''' Replaces prgsForm with a new, shown ProgressForm that uses msg for both of its text
    ''' arguments; the Commit routines later close it and dispose of it.
    ''' </summary>
    Friend Sub ShowPrgsForm(ByVal msg As String, ByVal max As Integer, Optional ByVal useTimer As Boolean = False, Optional ByVal useWrapper As Boolean = False)
        prgsForm = New ProgressForm(msg, msg, max, useTimer, useWrapper)
        prgsForm.Show()
    End Sub

    ''' <summary>
    ''' The Commit routines for circling endnotes, circling footnotes and sorting by sequence run
    ''' only when Registered or RegWhileTryIt is set; otherwise they show a notice and return before
    ''' any frame is opened.
    ''' </summary>
    Friend Sub CommitCircleEndnotes()
        Dim Msg As String
        Dim info As Object
        Dim caption As String
        If Not Registered AndAlso Not RegWhileTryIt Then
            info = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
            TadShowMsg(My.Resources.TadStrings.msgFunctionActiveAfterRegistered, info, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
            Exit Sub
        End If
        Try
            preTad("NIC_CircleEndnotes")
            CircleEndnotes()
            Msg = My.Resources.TadStrings.msgCircleEndnotesCompleted
            caption = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        Catch ex As Exception
            Msg = ex.Message
            caption = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        Finally
            postTad(False)
        End Try
        ' CircleEndnotes returns before creating a progress form when the document has no
        ' endnotes, so a missing form means there was nothing to circle. In that case, the prompt
        ' about missing endnotes replaces whatever message the Try block produced.
        If IsNothing(prgsForm) Then
            Msg = My.Resources.TadStrings.msgCircleEndnotesNoEndnote
            caption = IIf(wpsVersion, My.Resources.TadStrings.msgPromptWPS, My.Resources.TadStrings.msgPromptWord)
            TadShowMsg(Msg, caption, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        Else
            prgsForm.Close()
            DisposeFormAndEmptySpace(prgsForm)
            TadShowMsg(Msg, caption, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        End If
        ActivateWdObj2(wdObj)
    End Sub

    Friend Sub CommitCircleFootnotes()
        Dim Msg As String
        Dim info As Object
        Dim caption As String
        If Not Registered AndAlso Not RegWhileTryIt Then
            info = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
            TadShowMsg(My.Resources.TadStrings.msgFunctionActiveAfterRegistered, info, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
            Exit Sub
        End If
        Try
            preTad("NIC_CircleFootnotes")
            CircleFootnotes()
            Msg = My.Resources.TadStrings.msgCircleFootnotesCompleted
            caption = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        Catch ex As Exception
            Msg = ex.Message
            caption = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        Finally
            postTad(False)
        End Try
        If IsNothing(prgsForm) Then
            Msg = My.Resources.TadStrings.msgCircleFootnotesNoFootnote
            caption = IIf(wpsVersion, My.Resources.TadStrings.msgPromptWPS, My.Resources.TadStrings.msgPromptWord)
            TadShowMsg(Msg, caption, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        Else
            prgsForm.Close()
            DisposeFormAndEmptySpace(prgsForm)
            TadShowMsg(Msg, caption, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        End If
        ActivateWdObj2(wdObj)
    End Sub

    Friend Sub CommitSortSeqCircledNumbers()
        Dim Msg As String
        Dim info As Object
        Dim caption As String
        If Not Registered AndAlso Not RegWhileTryIt Then
            info = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
            TadShowMsg(My.Resources.TadStrings.msgFunctionActiveAfterRegistered, info, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
            Exit Sub
        End If
        Try
            preTad("NIC_SortSeqCircledNumbers")
            ' delRng4CircledNum is True only while the sort runs; the Finally block clears it on
            ' failure too, so later commands never see it left set.
            delRng4CircledNum = True
            SortSeqCircledNumbers()
            Msg = My.Resources.TadStrings.msgSortSeqCircledNumbersCompleted1
            caption = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        Catch ex As Exception
            Msg = ex.Message
            caption = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        Finally
            delRng4CircledNum = False
            postTad(False)
        End Try
        ' The progress form is missing when the sort failed before showing it, e.g. with no document.
        If Not IsNothing(prgsForm) Then prgsForm.Close()
        DisposeFormAndEmptySpace(prgsForm)
        TadShowMsg(Msg, caption, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        ActivateWdObj2(wdObj)
    End Sub

    ''' <summary>
    ''' Not gated by registration. It sets the endnote numbering rule first, then either removes
    ''' circles or sorts circled numbers, depending on removeCirclesInBatch.
    ''' </summary>
    Friend Sub CommitSortEntCircledNumbers()
        Dim Msg As String
        Dim caption As String
        Try
            preTad("NIC_SortEntCircledNumbers")
            SetEntNumberingRule()
            delRng4CircledNum = True
            If removeCirclesInBatch Then
                RemoveEntNumbersCircles()
                Msg = My.Resources.TadStrings.msgRemoveEntNumberCirclesCompleted
            Else
                SortEntCircledNumbers()
                Msg = My.Resources.TadStrings.msgSortEntCircledNumbersCompleted
            End If
            caption = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        Catch ex As Exception
            Msg = ex.Message
            caption = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        Finally
            delRng4CircledNum = False
            postTad(False)
        End Try
        ' Both workers exit before showing a progress form when the chosen range has no endnotes,
        ' which selects the prompt about missing endnotes here.
        If IsNothing(prgsForm) Then
            Msg = My.Resources.TadStrings.msgSortCircledNumbersNoEndnote
            caption = IIf(wpsVersion, My.Resources.TadStrings.msgPromptWPS, My.Resources.TadStrings.msgPromptWord)
            TadShowMsg(Msg, caption, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        Else
            prgsForm.Close()
            DisposeFormAndEmptySpace(prgsForm)
            TadShowMsg(Msg, caption, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        End If
        ActivateWdObj2(wdObj)
    End Sub

    Friend Sub CommitSortFntCircledNumbers()
        Dim Msg As String
        Dim caption As String
        Try
            preTad("NIC_SortFntCircledNumbers")
            SetFntNumberingRule()
            delRng4CircledNum = True
            If removeCirclesInBatch Then
                RemoveFntNumbersCircles()
                Msg = My.Resources.TadStrings.msgRemoveFntNumberCirclesCompleted
            Else
                SortFntCircledNumbers()
                Msg = My.Resources.TadStrings.msgSortFntCircledNumbersCompleted
            End If
            caption = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        Catch ex As Exception
            Msg = ex.Message
            caption = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        Finally
            delRng4CircledNum = False
            postTad(False)
        End Try
        If IsNothing(prgsForm) Then
            Msg = My.Resources.TadStrings.msgSortCircledNumbersNoFootnote
            caption = IIf(wpsVersion, My.Resources.TadStrings.msgPromptWPS, My.Resources.TadStrings.msgPromptWord)
            TadShowMsg(Msg, caption, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        Else
            prgsForm.Close()
            DisposeFormAndEmptySpace(prgsForm)
            TadShowMsg(Msg, caption, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        End If
        ActivateWdObj2(wdObj)
    End Sub

    ''' <summary>
    ''' Applies the user's numbering rule to the document's footnote options before a sort or
    ''' removal. The start number from startNum4Sorting is used only with RestartContinuous; for
    ''' example, with RestartContinuous and startNum4Sorting = 5 the first footnote is 5, and with
    ''' any other rule it is 1. Numbering is set to Arabic digits.
    ''' </summary>
    Private Sub SetFntNumberingRule()
        With wdObj.ActiveDocument.Content.FootnoteOptions
            .NumberingRule = numRule4Sorting
            If numRule4Sorting = NumberingRule.RestartContinuous Then
                .StartingNumber = startNum4Sorting
            Else
                .StartingNumber = 1
            End If
            .NumberStyle = Word.WdNoteNumberStyle.wdNoteNumberStyleArabic
        End With
    End Sub
    ''' <summary>
    ''' Endnote counterpart of SetFntNumberingRule, with the same rules for the start number and the
    ''' number style.
    ''' </summary>
    Private Sub SetEntNumberingRule()
        With wdObj.ActiveDocument.Content.EndnoteOptions
            .NumberingRule = numRule4Sorting
            If numRule4Sorting = NumberingRule.RestartContinuous Then
                .StartingNumber = startNum4Sorting
            Else
                .StartingNumber = 1
            End If
            .NumberStyle = Word.WdNoteNumberStyle.wdNoteNumberStyleArabic
        End With
    End Sub

    ''' <summary>
    ''' Returns with zero endnotes before any progress form exists, which the caller reads as
    ''' nothing to do. The progress maximum is 2 * count because CircleEndnotesGo advances twice per
    ''' endnote, so 5 endnotes give a maximum of 10.
    ''' </summary>
    Private Sub CircleEndnotes()
        Dim cnt As Integer
        With wdObj.ActiveDocument
            cnt = .Endnotes.Count
            If cnt = 0 Then Exit Sub
            ShowPrgsForm(My.Resources.TadStrings.msgCircleEndnotesOn, 2 * cnt)
            prgsForm.TopMost = True

            prgsForm.TopMost = False
            CircleEndnotesGo()
        End With
    End Sub

    ''' <summary>
    ''' Footnote counterpart of CircleEndnotes, with the same zero-count return and a maximum of 2 *
    ''' count.
    ''' </summary>
    Private Sub CircleFootnotes()
        Dim cnt As Integer
        With wdObj.ActiveDocument
            cnt = .Footnotes.Count
            If cnt = 0 Then Exit Sub
            ShowPrgsForm(My.Resources.TadStrings.msgCircleFoonotesOn, 2 * cnt)
            prgsForm.TopMost = True

            prgsForm.TopMost = False
            CircleFootnotesGo()
        End With
    End Sub

    ''' <summary>
    ''' Circles every plain endnote number, the reference in the text and the number at the start
    ''' of the endnote, as InsertEndNoteCircledNum builds them. Endnotes already circled are left
    ''' as they are. The progress moves twice per endnote.
    ''' </summary>
    Private Sub CircleEndnotesGo()
        Dim doc As Word.Document = wdObj.ActiveDocument
        Dim rng As Word.Range
        Dim num As Integer
        For i As Integer = 1 To doc.Endnotes.Count
            ' The number is read from the reference before either mark is changed, so the
            ' reference and the mark at the start of the note both get the same value.
            num = GetNoteNum(doc.Endnotes.Item(i).Reference, True)
            rng = doc.Endnotes.Item(i).Reference
            ' The field-code test gets a Duplicate so it cannot move or resize rng before
            ' CircleNoteMark uses it. The last argument is False for the reference in the text and
            ' True for the mark inside the note.
            If Not IsRngInFieldCode(rng.Duplicate) Then CircleNoteMark(rng, num, False)
            prgsForm.IncrePrgs()
            ' GetNoteMarkRng can return Nothing when the note text has no mark to circle; that
            ' endnote then only gets its reference circled, but progress still advances.
            rng = GetNoteMarkRng(doc.Endnotes.Item(i).Range, True)
            If Not IsNothing(rng) AndAlso Not IsRngInFieldCode(rng.Duplicate) Then CircleNoteMark(rng, num, True)
            prgsForm.IncrePrgs()
        Next
        SetEntBaseLineAlignmentCenter()
    End Sub

    ''' <summary>
    ''' Footnote counterpart of CircleEndnotesGo: for each footnote, it circles the reference and
    ''' the mark inside the note with the same number, advances progress twice, and finally centres
    ''' the footnote baselines.
    ''' </summary>
    Private Sub CircleFootnotesGo()
        Dim doc As Word.Document = wdObj.ActiveDocument
        Dim rng As Word.Range
        Dim num As Integer
        For i As Integer = 1 To doc.Footnotes.Count
            num = GetNoteNum(doc.Footnotes.Item(i).Reference, False)
            rng = doc.Footnotes.Item(i).Reference
            If Not IsRngInFieldCode(rng.Duplicate) Then CircleNoteMark(rng, num, False)
            prgsForm.IncrePrgs()
            rng = GetNoteMarkRng(doc.Footnotes.Item(i).Range, False)
            If Not IsNothing(rng) AndAlso Not IsRngInFieldCode(rng.Duplicate) Then CircleNoteMark(rng, num, True)
            prgsForm.IncrePrgs()
        Next
        SetFntBaseLineAlignmentCenter()
    End Sub

    ''' <summary>
    ''' Centres the baseline of every endnote paragraph, so the circled number sits on the line as
    ''' after InsertEndNoteCircledNum.
    ''' </summary>
    Private Sub SetEntBaseLineAlignmentCenter()
        For Each aWdEn As Word.Endnote In wdObj.ActiveDocument.Endnotes
            aWdEn.Range.ParagraphFormat.BaseLineAlignment = Word.WdBaselineAlignment.wdBaselineAlignCenter
        Next
    End Sub

    ''' <summary>
    ''' Footnote counterpart of SetEntBaseLineAlignmentCenter, used after circling and after sorting
    ''' footnotes.
    ''' </summary>
    Private Sub SetFntBaseLineAlignmentCenter()
        For Each aWdFt As Word.Footnote In wdObj.ActiveDocument.Footnotes
            aWdFt.Range.ParagraphFormat.BaseLineAlignment = Word.WdBaselineAlignment.wdBaselineAlignCenter
        Next
    End Sub

    ''' <summary>
    ''' Whether the editor is still there with a document open. A closed editor throws, which counts
    ''' as not active.
    ''' </summary>
    Friend Function IsWdObjActive() As Boolean
        Try
            ' Zero open documents also count as not active.
            If wdObj.Documents.Count <> 0 Then Return True
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Sorts by sequence with a fixed progress maximum of 20, independent of the note count. As in
    ''' the endnote and footnote sorts, field codes are shown only for the duration of the work.
    ''' </summary>
    Private Sub SortSeqCircledNumbers()
        Dim startedToShowFieldCodes As Boolean
        With wdObj.ActiveDocument
            ShowPrgsForm(My.Resources.TadStrings.msgSortCircledNumbersOn, 20)
            prgsForm.TopMost = True

            prgsForm.TopMost = False
            ' The view object is captured once, so the Finally block restores the same window's
            ' setting that was changed here.
            Dim wView = wdObj.ActiveWindow.View
            If Not wView.ShowFieldCodes Then
                wView.ShowFieldCodes = True
                startedToShowFieldCodes = True
            End If
            Try
                SortSeqCircledNumbersGo()
            Finally
                If startedToShowFieldCodes Then
                    wView.ShowFieldCodes = False
                End If
            End Try
        End With
    End Sub
    Private Sub MergeSameEndnotesGo()
    End Sub


    ''' <summary>
    ''' rngType4Sorting picks the scope. 0 counts the whole document, 1 counts the first section
    ''' touched by the selection, and any other value counts only the selection. The count is used
    ''' only to skip the work or to size the progress form at 2 * count.
    ''' </summary>
    Private Sub SortEntCircledNumbers()
        Dim startedToShowFieldCodes As Boolean
        Dim cnt As Integer
        With wdObj
            If rngType4Sorting = 0 Then
                cnt = .ActiveDocument.Endnotes.Count
            ElseIf rngType4Sorting = 1 Then
                cnt = .Selection.Sections.Item(1).Range.Endnotes.Count
            Else
                cnt = .Selection.Range.Endnotes.Count
            End If
        End With
        If cnt = 0 Then Exit Sub
        ShowPrgsForm(My.Resources.TadStrings.msgSortCircledNumbersOn, 2 * cnt)
        prgsForm.TopMost = True

        Dim wView = wdObj.ActiveWindow.View
        ' Field codes are switched on for the sort steps. They are switched off again, after a failed
        ' step too, only if this routine turned them on, so the user's own view setting is kept.
        If Not wView.ShowFieldCodes Then
            wView.ShowFieldCodes = True
            startedToShowFieldCodes = True
        End If
        ' Order matters: SortEntCircledNumbersGo runs first, then SortEntCircledNumbersCrGo, and
        ' only then are the baselines centred. If a step fails, the later steps are skipped while
        ' the view is still restored.
        Try
            SortEntCircledNumbersGo()
            SortEntCircledNumbersCrGo()
            SetEntBaseLineAlignmentCenter()
        Finally
            If startedToShowFieldCodes Then
                wView.ShowFieldCodes = False
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Removes circles from endnote numbers in the same scope and view frame that
    ''' SortEntCircledNumbers uses. It does not change the baseline alignment afterwards.
    ''' </summary>
    Private Sub RemoveEntNumbersCircles()
        Dim startedToShowFieldCodes As Boolean
        Dim cnt As Integer
        With wdObj
            If rngType4Sorting = 0 Then
                cnt = .ActiveDocument.Endnotes.Count
            ElseIf rngType4Sorting = 1 Then
                cnt = .Selection.Sections.Item(1).Range.Endnotes.Count
            Else
                cnt = .Selection.Range.Endnotes.Count
            End If
        End With
        If cnt = 0 Then Exit Sub
        ShowPrgsForm(My.Resources.TadStrings.msgRemoveCircledNumbersCirclesOn, 2 * cnt)
        prgsForm.TopMost = True

        Dim wView = wdObj.ActiveWindow.View
        If Not wView.ShowFieldCodes Then
            wView.ShowFieldCodes = True
            startedToShowFieldCodes = True
        End If
        Try
            RemoveEntNumbersCirclesGo()
            RemoveEntNumbersCrCirclesGo()
        Finally
            If startedToShowFieldCodes Then
                wView.ShowFieldCodes = False
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Footnote counterpart of RemoveEntNumbersCircles, with the same scope choice from
    ''' rngType4Sorting and the same progress maximum of 2 * count.
    ''' </summary>
    Private Sub RemoveFntNumbersCircles()
        Dim startedToShowFieldCodes As Boolean
        Dim cnt As Integer
        With wdObj
            If rngType4Sorting = 0 Then
                cnt = .ActiveDocument.Footnotes.Count
            ElseIf rngType4Sorting = 1 Then
                cnt = .Selection.Sections.Item(1).Range.Footnotes.Count
            Else
                cnt = .Selection.Range.Footnotes.Count
            End If
        End With
        If cnt = 0 Then Exit Sub
        ShowPrgsForm(My.Resources.TadStrings.msgRemoveCircledNumbersCirclesOn, 2 * cnt)
        prgsForm.TopMost = True

        Dim wView = wdObj.ActiveWindow.View
        If Not wView.ShowFieldCodes Then
            wView.ShowFieldCodes = True
            startedToShowFieldCodes = True
        End If
        Try
            RemoveFntNumbersCirclesGo()
            RemoveFntNumbersCrCirclesGo()
        Finally
            If startedToShowFieldCodes Then
                wView.ShowFieldCodes = False
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Footnote counterpart of SortEntCircledNumbers: it sorts, runs the Cr step, then centres the
    ''' footnote baselines, all while field codes are shown.
    ''' </summary>
    Private Sub SortFntCircledNumbers()
        Dim startedToShowFieldCodes As Boolean
        Dim cnt As Integer
        With wdObj
            If rngType4Sorting = 0 Then
                cnt = .ActiveDocument.Footnotes.Count
            ElseIf rngType4Sorting = 1 Then
                cnt = .Selection.Sections.Item(1).Range.Footnotes.Count
            Else
                cnt = .Selection.Range.Footnotes.Count
            End If
        End With
        If cnt = 0 Then Exit Sub
        ShowPrgsForm(My.Resources.TadStrings.msgSortCircledNumbersOn, 2 * cnt)
        prgsForm.TopMost = True

        Dim wView = wdObj.ActiveWindow.View
        If Not wView.ShowFieldCodes Then
            wView.ShowFieldCodes = True
            startedToShowFieldCodes = True
        End If
        Try
            SortFntCircledNumbersGo()
            SortFntCircledNumbersCrGo()
            SetFntBaseLineAlignmentCenter()
        Finally
            If startedToShowFieldCodes Then
                wView.ShowFieldCodes = False
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Turns the content of rng into the code of a new empty field, so formatted text such as "12"
    ''' ends up between field braces. The returned field shows its codes.
    ''' </summary>
    Private Function AddFieldBraces4Rng(ByVal rng As Word.Range) As Word.Field
        CustomRecordPause()
        ' The content must be captured as WordOpenXML before the Delete below, because it is the
        ' only copy. The read is placed between CustomRecordPause and CustomRecordResume.
        Dim val4NewField As String = rng.WordOpenXML
        CustomRecordResume()
        rng.Delete()
        ' After Delete, rng is collapsed where the text was, so the field is inserted at the same
        ' spot. PreserveFormatting is False.
        Dim fld = rng.Document.Fields.Add(rng, Word.WdFieldType.wdFieldEmpty, "", False)
        fld.ShowCodes = True
        fld.Code.InsertXML(val4NewField)
        ' When wpsVersion is not set, RemoveParaSign is applied to the field code after the XML is
        ' inserted.
        If Not wpsVersion Then RemoveParaSign(fld.Code)
        Return fld
    End Function

    ''' <summary>
    ''' Returns the range of the whole field around rng, braces included, or Nothing when no such
    ''' field is found.
    ''' </summary>
    Private Function GetFieldRng4mInnerRng(ByVal rng As Word.Range) As Word.Range
        Dim refRng As Word.Range
        Dim rng1 As Word.Range
        ' With wpsVersion set, the first field inside rng is used. Its code range is widened by
        ' one character on each side to cover the braces, and it is returned only if rng lies
        ' within that widened range.
        If wpsVersion Then
            If rng.Fields.Count <> 0 Then
                refRng = rng.Fields(1).Code
                refRng.MoveStart(Word.WdUnits.wdCharacter, -1)
                refRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                If rng.InRange(refRng) Then Return refRng
            End If
        Else
            ' Without wpsVersion, it searches backward for a field from the start of rng and keeps
            ' the original extent in refRng. The caller's rng is collapsed and then moved by Find,
            ' so callers should pass a Duplicate if they need the range afterwards.
            refRng = rng.Duplicate
            rng.Collapse(Word.WdCollapseDirection.wdCollapseStart)
            With rng.Find
                .ClearFormatting()
                ' "^d" is Word's Find code for a field. The search runs backward and stops at the
                ' start of the document instead of wrapping.
                .Text = "^d"
                .Forward = False
                .Wrap = Word.WdFindWrap.wdFindStop
                If .Execute() Then
                    rng1 = rng.Duplicate
                    ' The nearest field before rng counts only if it encloses the original range.
                    ' A field that ends before rng begins leads to Nothing.
                    If refRng.InRange(rng1) Then Return rng1
                End If
            End With
        End If
        Return Nothing
    End Function

End Class
