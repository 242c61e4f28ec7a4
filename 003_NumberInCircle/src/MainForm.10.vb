' Handles footnotes and endnotes whose reference marks are wrapped in fields next to a drawn
' circled number. It can delete the notes in a selection, jump between a note's text and its
' reference, insert a new circled-number note, and tidy footnote indents and endnote separators.
' GetFld4mInnerRng and GetRng4Jump find the field or note behind a position, and NoteDel and
' NoteJump build on them. Insertion runs in a fixed order: check the story, validate the number,
' draw the circle in the body, wrap a new note reference in an empty field, then move the note's
' own number mark into a second field in the note text and draw its circle. All of it works
' through the shared wdObj object and its current Selection, and it branches on wpsVersion where
' the host behaves differently.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word

Partial Public Class MainForm
    Inherits Form

#Region "类级变量定义"
    '进度条窗体

#End Region

#Region "0.2.0 获取区域所在的域"
    ''' <summary>
    ''' 获取区域所在的域
    ''' </summary>
    ''' <param name="rng">要查找的区域</param>
    ''' <returns>找到的域，未找到时返回Nothing</returns>
    ''' <remarks>WPS中直接取区域中的域</remarks>
    Private Function GetFld4mInnerRng(rng As Word.Range) As Word.Field
        ' When wpsVersion is set, the field is read straight from the range. With one field that
        ' field is returned, with two the second one, and with any other count, such as zero or
        ' three, the method falls through to Nothing.
        If wpsVersion Then
            Dim nFldCount As Integer = rng.Fields.Count
            If nFldCount = 1 Then
                Return rng.Fields.Item(1)
            End If
            If nFldCount = 2 Then
                Return rng.Fields.Item(2)
            End If
        Else
            Dim blnFound As Boolean
            ' Otherwise the method searches backwards from the start of a copy of rng for the
            ' nearest field ("^d" matches a field in Word's Find). The search stops at the top of
            ' the story instead of wrapping.
            Dim aWdRng As Word.Range = rng.Duplicate
            Dim bWdRng As Word.Range
            aWdRng.Collapse(Word.WdCollapseDirection.wdCollapseStart)
            With aWdRng.Find
                .ClearFormatting()
                .Text = "^d"
                .Forward = False
                .Wrap = Word.WdFindWrap.wdFindStop
                blnFound = .Execute()
                If blnFound Then
                    bWdRng = aWdRng.Duplicate
                    ' InRange is true when rng lies inside the found range, so only a field that
                    ' encloses rng is returned. A field found earlier in the text that ends before
                    ' rng yields Nothing.
                    If rng.InRange(bWdRng) Then
                        Return bWdRng.Fields.Item(1)
                    End If
                End If
            End With
        End If
        Return Nothing
    End Function
#End Region

#Region "0.2.1 连续性删除所选的n个脚注/尾注"
    ''' <summary>
    '''删除选定脚注或尾注（注意空格）
    ''' </summary>
    ''' <remarks>只删除脚注用SelWithNotesDelete(...)就可以了，但尾注不行</remarks>
    Private Sub NoteDel()
        ' Errors are rethrown to the caller, but the Finally block still closes any progress form
        ' that was opened.
        Try
            Dim aWdSel As Word.Selection = wdObj.Selection
            Dim nNoteCount, nNoteNo As Integer
            Dim aWdFld As Word.Field
            Dim aWdRng As Word.Range = Nothing
            If IsSelInFootnoteText() Then
                ' As the endnote branch notes, field codes must be visible for the deletion to
                ' succeed. They are hidden again after the loop.
                wdObj.ActiveWindow.View.ShowFieldCodes = True
                Dim bWdRng As Word.Range = aWdSel.Range.Duplicate
                Dim fntns As Word.Footnotes = bWdRng.Footnotes
                ' The note count is fixed before the loop and taken from the notes inside the
                ' current selection.
                nNoteCount = fntns.Count
                Dim strPrompt As String
                Dim strSbarMsg As String
                ' A status message appears only when more than one note is deleted. It goes to
                ' Word's status bar when created4mRibbon is set, and otherwise to the progress
                ' form that the Finally block closes.
                If nNoteCount > 1 Then
                    strPrompt = If(wpsVersion, My.Resources.TadStrings.msgPromptWPS, My.Resources.TadStrings.msgPromptWord)
                    strSbarMsg = My.Resources.TadStrings.sbarNotesItemDeleting
                    If created4mRibbon Then
                        wdObj.StatusBar = strSbarMsg
                    Else
                        ShowPrgsForm(strSbarMsg, 10, True, False)
                    End If
                End If
                For nNoteNo = 1 To nNoteCount
                    ' Item(1) is read on every pass rather than Item(nNoteNo). The loop relies on
                    ' each deletion removing that note from the collection so the next note moves
                    ' to the front. Example: three selected footnotes give three passes, and each
                    ' pass deletes the then-first note.
                    Dim wdRngRef As Word.Range = fntns.Item(1).Reference
                    aWdFld = GetFld4mInnerRng(wdRngRef)
                    If IsNothing(aWdFld) Then
                        aWdRng = wdRngRef.Duplicate
                    Else
                        ' For a reference wrapped in a field, the field code range is widened one
                        ' character on each side to take in the field's begin and end marks. It is
                        ' widened one more character when that range already holds an inline
                        ' shape, so the whole field goes at once.
                        aWdRng = aWdFld.Code
                        aWdRng.MoveStart(Word.WdUnits.wdCharacter, -1)
                        aWdRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                        If aWdRng.InlineShapes.Count <> 0 Then
                            aWdRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                        End If
                    End If
                    If Not IsNothing(aWdRng) Then
                        ' The field inside the range is deleted first, then the rest of the
                        ' widened range.
                        If aWdRng.Fields.Count <> 0 Then aWdRng.Fields.Item(1).Delete()
                        aWdRng.Delete()
                    End If
                Next nNoteNo
                wdObj.ActiveWindow.View.ShowFieldCodes = False
            ElseIf IsSelInEndnoteText() Then
                '首先显示域代码，否则无法删除！
                wdObj.ActiveWindow.View.ShowFieldCodes = True
                Dim bWdRng As Word.Range = aWdSel.Range.Duplicate
                Dim enots As Word.Endnotes = bWdRng.Endnotes
                nNoteCount = enots.Count
                Dim strPrompt As String
                Dim strSbarMsg As String
                If nNoteCount > 1 Then
                    strPrompt = If(wpsVersion, My.Resources.TadStrings.msgPromptWPS, My.Resources.TadStrings.msgPromptWord)
                    strSbarMsg = My.Resources.TadStrings.sbarNotesItemDeleting
                    If created4mRibbon Then
                        wdObj.StatusBar = strSbarMsg
                    Else
                        ShowPrgsForm(strSbarMsg, 10, True, False)
                    End If
                End If
                For nNoteNo = 1 To nNoteCount
                    Dim wdRngRef As Word.Range = enots.Item(1).Reference
                    aWdFld = GetFld4mInnerRng(wdRngRef)
                    If IsNothing(aWdFld) Then
                        aWdRng = wdRngRef.Duplicate
                    Else
                        aWdRng = aWdFld.Code
                        aWdRng.MoveStart(Word.WdUnits.wdCharacter, -1)
                        aWdRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                        If aWdRng.InlineShapes.Count <> 0 Then
                            aWdRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                        End If
                    End If
                    If Not IsNothing(aWdRng) Then
                        If aWdRng.Fields.Count <> 0 Then aWdRng.Fields.Item(1).Delete()
                        aWdRng.Delete()
                    End If
                Next nNoteNo
                wdObj.ActiveWindow.View.ShowFieldCodes = False
            Else
                ' Outside note text only the first character of the selection is examined. When
                ' the selection holds an inline shape, its end is first pulled back one character.
                aWdRng = aWdSel.Range.Duplicate
                If aWdRng.InlineShapes.Count <> 0 Then
                    aWdRng.MoveEnd(Word.WdUnits.wdCharacter, -1)
                End If
                aWdRng.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                aWdRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                ' Nothing is deleted unless that one character carries a footnote or endnote
                ' reference.
                If aWdRng.Footnotes.Count <> 0 OrElse aWdRng.Endnotes.Count <> 0 Then
                    aWdRng = aWdRng.Duplicate
                Else
                    aWdRng = Nothing
                End If
                If Not IsNothing(aWdRng) Then
                    If aWdRng.Fields.Count <> 0 Then aWdRng.Fields.Item(1).Delete()
                    aWdRng.Delete()
                End If
            End If
            aWdSel = Nothing
        Catch ex As Exception
            ' The callers show the error.
            Throw
        Finally
            ' The progress form is only ever shown when created4mRibbon is false, so only then is
            ' it closed and disposed.
            If Not created4mRibbon Then
                If Not IsNothing(prgsForm) Then
                    prgsForm.Close()
                    DisposeFormAndEmptySpace(prgsForm)
                End If
            End If
        End Try
    End Sub
#End Region

#Region "0.2.2 连续性跳转到所选的n个脚注/尾注"
    ''' <summary>
    ''' 连续性跳转到所选的n个脚注/尾注
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub NoteJump()
        ' Any error is swallowed, so a failed jump leaves the selection where it was.
        Try
            Dim aWdSel As Word.Selection = wdObj.Selection
            Dim aWdFld As Word.Field
            Dim aWdRng1 As Word.Range = Nothing
            If IsSelInFootnoteText() Then
                ' From note text the jump goes to the reference of the first note in the
                ' selection. When that reference sits in a field, the target is the end of the
                ' field's result instead of the bare mark.
                Dim aWdRngRef As Word.Range = aWdSel.Footnotes.Item(1).Reference
                aWdFld = GetFld4mInnerRng(aWdRngRef)
                If IsNothing(aWdFld) Then
                    aWdRng1 = aWdRngRef.Duplicate
                Else
                    aWdRng1 = aWdFld.Result
                    aWdRng1.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                    aWdRng1.Move(Word.WdUnits.wdCharacter, 1)
                    aWdRng1.Move(Word.WdUnits.wdCharacter, -1)
                End If
            ElseIf IsSelInEndnoteText() Then
                Dim aWdRngRef As Word.Range = aWdSel.Endnotes.Item(1).Reference
                aWdFld = GetFld4mInnerRng(aWdRngRef)
                If IsNothing(aWdFld) Then
                    aWdRng1 = aWdRngRef.Duplicate
                Else
                    aWdRng1 = aWdFld.Result
                    aWdRng1.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                    aWdRng1.Move(Word.WdUnits.wdCharacter, 1)
                    aWdRng1.Move(Word.WdUnits.wdCharacter, -1)
                End If
            Else
                ' From the body, the probe is the first character of the selection, with its end
                ' pulled back one character when an inline shape is included.
                Dim aWdRng0 As Word.Range = aWdSel.Range.Duplicate
                '注意：一定要先收缩选择区间，否则可能会报错！
                If aWdRng0.InlineShapes.Count <> 0 Then
                    aWdRng0.MoveEnd(Word.WdUnits.wdCharacter, -1)
                End If
                aWdRng0.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                aWdRng0.MoveEnd(Word.WdUnits.wdCharacter, 1)
                aWdRng1 = GetRng4Jump(aWdRng0)
                ' If the character at the caret yields no note, the probe shifts one character
                ' left and tries again, which covers a caret placed just after a reference mark.
                ' Example: a caret at position 10 first checks 10–11, then 9–10.
                If IsNothing(aWdRng1) Then
                    aWdRng0.MoveStart(Word.WdUnits.wdCharacter, -1)
                    aWdRng0.MoveEnd(Word.WdUnits.wdCharacter, -1)
                    aWdRng1 = GetRng4Jump(aWdRng0)
                End If
            End If
            ' Whatever the target, the range is collapsed to its start, so the jump leaves an
            ' insertion point rather than a selected range.
            If Not IsNothing(aWdRng1) Then
                aWdRng1.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                aWdRng1.Select()
            End If
            aWdSel = Nothing
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' 获取要跳转到的脚注/尾注正文
    ''' </summary>
    ''' <param name="rng">插入点处的一个字符</param>
    ''' <returns>该字符处引用标记所属注释的正文，没有时返回Nothing</returns>
    ''' <remarks>带圈的引用标记包在域中，故在整个域中查找引用标记</remarks>
    Private Function GetRng4Jump(ByVal rng As Word.Range) As Word.Range
        ' The method works on a copy so the caller's range is not moved.
        Dim aWdRng As Word.Range = rng.Duplicate
        ' The drawn circle follows the field of its mark, so on the circle the probe takes the
        ' character before it.
        If aWdRng.InlineShapes.Count <> 0 Then
            aWdRng.MoveStart(Word.WdUnits.wdCharacter, -1)
            aWdRng.MoveEnd(Word.WdUnits.wdCharacter, -1)
        End If
        ' When GetFieldRng4mInnerRng returns a range, the whole of it is searched for notes
        ' instead of the single character, because the reference mark sits inside the field rather
        ' than at the probe.
        Dim fldRng As Word.Range = GetFieldRng4mInnerRng(aWdRng.Duplicate)
        If Not IsNothing(fldRng) Then aWdRng = fldRng
        ' Footnotes are checked before endnotes, and only the first note found counts. The
        ' returned range is the note text, not its reference.
        If aWdRng.Footnotes.Count <> 0 Then Return aWdRng.Footnotes.Item(1).Range
        If aWdRng.Endnotes.Count <> 0 Then Return aWdRng.Endnotes.Item(1).Range
        Return Nothing
    End Function
#End Region

#Region "0.2.6 判断选定内容所在的位置"
    ''' <summary>
    ''' 选定内容是否在脚注正文中
    ''' </summary>
    Private Function IsSelInFootnoteText() As Boolean
        Return wdObj.Selection.StoryType = Word.WdStoryType.wdFootnotesStory
    End Function

    ''' <summary>
    ''' 选定内容是否在尾注正文中
    ''' </summary>
    Private Function IsSelInEndnoteText() As Boolean
        Return wdObj.Selection.StoryType = Word.WdStoryType.wdEndnotesStory
    End Function

    ''' <summary>
    ''' 选定内容处不能插入脚注：脚注只能从正文或脚注正文（移到其引用标记之后）插入
    ''' </summary>
    Private Function IsSelNot4FootNote() As Boolean
        ' Only the main text and footnote stories allow a footnote. Headers, comments, endnotes
        ' and any other story return True.
        Select Case wdObj.Selection.StoryType
            Case Word.WdStoryType.wdMainTextStory, Word.WdStoryType.wdFootnotesStory
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' 选定内容处不能插入尾注：尾注只能从正文或尾注正文（移到其引用标记之后）插入
    ''' </summary>
    Private Function IsSelNot4EndNote() As Boolean
        ' The same rule applies to endnotes: only the main text and endnote stories return False.
        Select Case wdObj.Selection.StoryType
            Case Word.WdStoryType.wdMainTextStory, Word.WdStoryType.wdEndnotesStory
                Return False
        End Select
        Return True
    End Function
#End Region

#Region "0.2.3 切换显示/隐藏域代码"
    ''' <summary>
    ''' Flips the window's field-code display, then scrolls the selection back into view because the
    ''' layout changes with the display. Errors are ignored.
    ''' </summary>
    Private Sub ToggleFieldCodes()
        Try
            With wdObj.ActiveWindow.View
                .ShowFieldCodes = Not .ShowFieldCodes
            End With
            wdObj.ActiveWindow.ScrollIntoView(wdObj.Selection.Range)
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "0.1.8 插入尾注圆圈序号"
    ''' <summary>
    ''' 插入尾注圆圈序号
    ''' </summary>
    ''' <param name="num">要插入的尾注编号</param>
    ''' <remarks></remarks>
    Private Sub InsertEndNoteCircledNum(num As Integer)
        ' The story is checked before the template setup is read or the number is validated. When
        ' the check fails, the user is warned and nothing in the document changes.
        If IsSelNot4EndNote() Then
            ShowMsgAddEndNoteInWrongPlace()
            Exit Sub
        End If
        Dim lngInsPos As Integer
        Dim wdNote As Word.Endnote
        Dim strFontName As String = ""
        ' The template setup for the current ID supplies every drawing parameter filled in below.
        Dim aTmplSetup As ModTypeDef.TemplateSetup = ThesisTemplateSetups.Item(CurTemplateSetupID)
        If Not CheckValid4EntCircledNumInsertion(num) Then Exit Sub
        ' ToggleFields2Results runs only after validation passes and before anything is drawn.
        ToggleFields2Results()
        Dim bInverse, bSuperScript, bLargeCircle, bLongCircle As Boolean
        Dim sngMoveRight, sngMoveDown As Single
        Dim bDoubleCircle, bFillTens, bFillHundreds As Boolean
        Dim sngShrink2Digits, sngShrink3Digits, sngShrinkCircle As Single
        Dim sngWidth As Single
        Dim bBoldCircle, bBoldNormal As Boolean
        Dim clrCircle, clrNum, intSuperScriptLoc As Integer
        With wdObj.Selection
            ' When the method starts inside endnote text, the selection moves to two characters
            ' past the end of the first selected endnote's reference, and the new note is built
            ' from there.
            If IsSelInEndnoteText() Then
                wdNote = .Endnotes.Item(1)
                lngInsPos = wdNote.Reference.End
                .Document.Range(lngInsPos + 2, lngInsPos + 2).Select()
            End If

            ' The body mark uses the normal parameter set. The note text later uses the footnote
            ' set, which the endnote path shares.
            FillParams4CircledNumNormal(aTmplSetup, strFontName, sngWidth, bSuperScript, sngMoveRight, sngMoveDown, sngShrink2Digits, sngShrink3Digits, sngShrinkCircle, clrCircle, clrNum, bInverse, bLargeCircle, bLongCircle, bDoubleCircle, bFillTens, bFillHundreds, bBoldCircle, bBoldNormal, intSuperScriptLoc)
            DrawCircledNumber(num, strFontName, sngWidth, bSuperScript, sngMoveRight, sngMoveDown, sngShrink2Digits, sngShrink3Digits, sngShrinkCircle, clrCircle, clrNum, bInverse, bLargeCircle, bLongCircle, bDoubleCircle, bFillTens, bFillHundreds, .Range, False, bBoldCircle, bBoldNormal, intSuperScriptLoc)
            '插入尾注引用标记
            Dim wdFld1 As Word.Field = .Document.Fields.Add(.Range, Word.WdFieldType.wdFieldEmpty, "", False)
            ' Field codes are shown so that Code is an editable range. Its text is cleared and the
            ' new endnote is added on it, which places the reference mark inside the field code
            ' beside the drawn circle.
            wdFld1.ShowCodes = True
            Dim wdRngFld As Word.Range = wdFld1.Code
            wdRngFld.Text = ""
            wdNote = .Document.Endnotes.Add(wdRngFld)
            wdFld1.ShowCodes = False
            '删除wdRngFld中的尾注编号
            wdRngFld = wdNote.Range.Paragraphs.Item(1).Range
            ' The note's own number mark is taken as the first character of the note's first
            ' paragraph.
            wdRngFld.Collapse(Word.WdCollapseDirection.wdCollapseStart)
            wdRngFld.MoveEnd(Word.WdUnits.wdCharacter, 1)
            CustomRecordPause()
            ' The mark is saved as WordOpenXML before it is deleted. It is then re-inserted into
            ' the code of a fresh empty field at the same spot, so the note text gets the same
            ' field-wrapped structure as the body.
            Dim strXML As String = wdRngFld.WordOpenXML
            CustomRecordResume()
            wdRngFld.Delete()
            Dim wdFld2 As Word.Field = .Document.Fields.Add(wdRngFld, Word.WdFieldType.wdFieldEmpty, , False)
            wdFld2.ShowCodes = True
            wdFld2.Code.InsertXML(strXML)
            ' RemoveParaSign strips the first paragraph mark from the new field code, which would
            ' otherwise leave an empty line at the top of the note. This step is skipped when
            ' wpsVersion is set.
            If Not wpsVersion Then RemoveParaSign(wdFld2.Code)
            wdFld2.ShowCodes = False
            wdRngFld = wdFld2.Result
            ' Selecting the field result makes the selection the place where the circle in the
            ' note text is drawn.
            wdRngFld.Select()
            '处理尾注中的圆圈序号
            FillParams4CircledNumFootnote(aTmplSetup, strFontName, sngWidth, bSuperScript, sngMoveRight, sngMoveDown, sngShrink2Digits, sngShrink3Digits, sngShrinkCircle, clrCircle, clrNum, bInverse, bLargeCircle, bLongCircle, bDoubleCircle, bFillTens, bFillHundreds, bBoldCircle, bBoldNormal, intSuperScriptLoc)
            DrawCircledNumber(num, strFontName, sngWidth, bSuperScript, sngMoveRight, sngMoveDown, sngShrink2Digits, sngShrink3Digits, sngShrinkCircle, clrCircle, clrNum, bInverse, bLargeCircle, bLongCircle, bDoubleCircle, bFillTens, bFillHundreds, .Range, False, bBoldCircle, bBoldNormal, intSuperScriptLoc)
            ' After drawing, the selection moves two characters right, and the baseline alignment
            ' of its paragraph is set to centre.
            .MoveRight(Word.WdUnits.wdCharacter, 2)
            .ParagraphFormat.BaseLineAlignment = Word.WdBaselineAlignment.wdBaselineAlignCenter
        End With
    End Sub
#End Region

#Region "0.2.4 插入脚注圆圈序号"
    ''' <summary>
    ''' 插入脚注圆圈序号
    ''' </summary>
    ''' <param name="num">要插入的脚注编号</param>
    ''' <remarks></remarks>
    Private Sub InsertFootNoteCircledNum(num As Integer)
        ' Follows the same sequence as the endnote insertion, using footnote checks and footnotes,
        ' and ends with an indent update.
        If IsSelNot4FootNote() Then
            ShowMsgAddFootNoteInWrongPlace()
            Exit Sub
        End If
        Dim lngInsPos As Integer
        Dim wdNote As Word.Footnote
        Dim strFontName As String = ""
        Dim aTmplSetup As ModTypeDef.TemplateSetup = ThesisTemplateSetups.Item(CurTemplateSetupID)
        If Not CheckValid4FntCircledNumInsertion(num) Then Exit Sub
        ToggleFields2Results()
        Dim bInverse, bSuperScript, bLargeCircle, bLongCircle As Boolean
        Dim sngMoveRight, sngMoveDown As Single
        Dim bDoubleCircle, bFillTens, bFillHundreds As Boolean
        Dim sngShrink2Digits, sngShrink3Digits, sngWidth, sngShrinkCircle As Single
        Dim bBoldCircle, bBoldNormal As Boolean
        Dim clrCircle, clrNum, intSuperScriptLoc As Integer
        Dim strTextXML1 As String
        With wdObj.Selection
            If IsSelInFootnoteText() Then
                wdNote = .Footnotes.Item(1)
                lngInsPos = wdNote.Reference.End
                ' Within footnote text, the insertion point becomes two characters past the end of
                ' the first selected footnote's reference.
                .Document.Range(lngInsPos + 2, lngInsPos + 2).Select()
            End If

            FillParams4CircledNumNormal(aTmplSetup, strFontName, sngWidth, bSuperScript, sngMoveRight, sngMoveDown, sngShrink2Digits, sngShrink3Digits, sngShrinkCircle, clrCircle, clrNum, bInverse, bLargeCircle, bLongCircle, bDoubleCircle, bFillTens, bFillHundreds, bBoldCircle, bBoldNormal, intSuperScriptLoc)
            DrawCircledNumber(num, strFontName, sngWidth, bSuperScript, sngMoveRight, sngMoveDown, sngShrink2Digits, sngShrink3Digits, sngShrinkCircle, clrCircle, clrNum, bInverse, bLargeCircle, bLongCircle, bDoubleCircle, bFillTens, bFillHundreds, .Range, False, bBoldCircle, bBoldNormal, intSuperScriptLoc)
            '插入脚注引用标记
            Dim wdFld1 As Word.Field = .Document.Fields.Add(.Range, Word.WdFieldType.wdFieldEmpty, "", False)
            wdFld1.ShowCodes = True
            Dim wdRngFld As Word.Range = wdFld1.Code
            wdRngFld.Text = ""
            wdNote = .Document.Footnotes.Add(wdRngFld)
            wdFld1.ShowCodes = False
            '删除wdRngFld中的脚注编号
            wdRngFld = wdNote.Range.Paragraphs.Item(1).Range
            wdRngFld.Collapse(Word.WdCollapseDirection.wdCollapseStart)
            wdRngFld.MoveEnd(Word.WdUnits.wdCharacter, 1)
            CustomRecordPause()
            strTextXML1 = wdRngFld.WordOpenXML
            CustomRecordResume()
            wdRngFld.Delete()
            Dim wdFld2 As Word.Field = .Document.Fields.Add(wdRngFld, Word.WdFieldType.wdFieldEmpty, , False)
            wdFld2.ShowCodes = True
            wdFld2.Code.InsertXML(strTextXML1)
            If Not wpsVersion Then RemoveParaSign(wdFld2.Code)
            wdFld2.ShowCodes = False
            wdRngFld = wdFld2.Result
            wdRngFld.Select()
            '处理脚注中的圆圈序号
            FillParams4CircledNumFootnote(aTmplSetup, strFontName, sngWidth, bSuperScript, sngMoveRight, sngMoveDown, sngShrink2Digits, sngShrink3Digits, sngShrinkCircle, clrCircle, clrNum, bInverse, bLargeCircle, bLongCircle, bDoubleCircle, bFillTens, bFillHundreds, bBoldCircle, bBoldNormal, intSuperScriptLoc)
            DrawCircledNumber(num, strFontName, sngWidth, bSuperScript, sngMoveRight, sngMoveDown, sngShrink2Digits, sngShrink3Digits, sngShrinkCircle, clrCircle, clrNum, bInverse, bLargeCircle, bLongCircle, bDoubleCircle, bFillTens, bFillHundreds, .Range, False, bBoldCircle, bBoldNormal, intSuperScriptLoc)
            .MoveRight(Word.WdUnits.wdCharacter, 2)
            .ParagraphFormat.BaseLineAlignment = Word.WdBaselineAlignment.wdBaselineAlignCenter

            ' Every footnote's first-line indent is reset after insertion; the endnote path has no
            ' such step.
            UpdateFootnoteIndent()
        End With
    End Sub
#End Region

#Region "0.2.5 删除区域中的段落标记"
    ''' <summary>
    ''' 删除区域中的段落标记
    ''' </summary>
    ''' <param name="rng">包含圆圈序号的域代码区域</param>
    ''' <remarks>主要用于脚注和尾注，这样可以消除脚注或尾注前置的空行</remarks>
    Private Sub RemoveParaSign(rng As Word.Range)
        ' Find and replace is confined to rng (wdFindStop) and replaces only the first paragraph
        ' mark found. A range without one is left unchanged.
        With rng.Find
            .ClearFormatting()
            .Text = "^13"
            .Replacement.Text = ""
            .MatchByte = True
            .MatchWildcards = False
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            .Execute(Replace:=Word.WdReplace.wdReplaceOne)
        End With
    End Sub
#End Region

#Region "0.1.13 定义并设定脚注悬挂缩进为0"
    Friend Sub ThreadUpdateFootnoteIndent()
        ' Runs UpdateFootnoteIndent on a new thread after SetCulture is applied to it. The caller
        ' does not wait for the thread to finish.
        Dim thUpdFootnoteIndent As New System.Threading.Thread(AddressOf UpdateFootnoteIndent)
        SetCulture(thUpdFootnoteIndent)
        thUpdFootnoteIndent.Start()
    End Sub

    Friend Sub UpdateFootnoteIndent()
        With wdObj.ActiveDocument
            ' With no footnotes nothing is touched, not even the separator.
            If .Footnotes.Count = 0 Then Exit Sub
            Try
                ' The separator's indent is set first. A host that throws NotImplementedException
                ' here skips only that step, and the per-footnote loop still runs.
                With .Footnotes.Separator.ParagraphFormat
                    .FirstLineIndent = wdObj.CentimetersToPoints(0.0)
                End With
            Catch ex As NotImplementedException
            End Try
            ' CentimetersToPoints(0.0) is 0 points, so every paragraph of every footnote in the
            ' document loses its first-line indent, not only the note just inserted.
            For Each aWdFt As Word.Footnote In .Footnotes
                With aWdFt.Range.ParagraphFormat
                    .FirstLineIndent = wdObj.CentimetersToPoints(0.0)
                End With
            Next
        End With
    End Sub
#End Region

#Region "0.1.11 综合删减尾改脚注功能区的函数"
    ''' <summary>
    ''' 获取WPS/Word在Ribbon中所设定的脚注编号规则
    ''' </summary>
    ''' <returns>wdNumberingRule的枚举值</returns>
    ''' <remarks></remarks>
    Private Function GetFnNumberRule() As WdNumberingRule
        ' Maps the ribbon's NumberRule value: 1 restarts numbering per section, 2 restarts per
        ' page, and any other value, such as 0 or 3, numbers continuously.
        Select Case NumberRule
            Case 1
                Return WdNumberingRule.wdRestartSection
            Case 2
                Return WdNumberingRule.wdRestartPage
            Case Else
                Return WdNumberingRule.wdRestartContinuous
        End Select
    End Function

    ''' <summary>
    ''' 获取WPS/Word在Ribbon中所设定的脚注编号样式
    ''' </summary>
    ''' <returns>wdNoteNumberStyle脚注编号样式的枚举值</returns>
    ''' <remarks></remarks>
    Private Function GetFnNumberStyle() As Integer
        ' Matches the exact display text of the chosen style. Any other text returns -1, which is
        ' not a note number style, so callers must handle it.
        Select Case NumberStyle
            Case "①, ②, ③, ..."
                Return WdNoteNumberStyle.wdNoteNumberStyleNumberInCircle
            Case "1, 2, 3, ..."
                Return WdNoteNumberStyle.wdNoteNumberStyleArabic
            Case "a, b, c, ..."
                Return WdNoteNumberStyle.wdNoteNumberStyleLowercaseLetter
            Case "A, B, C, ..."
                Return WdNoteNumberStyle.wdNoteNumberStyleUppercaseLetter
            Case "i, ii, iii, ..."
                Return WdNoteNumberStyle.wdNoteNumberStyleLowercaseRoman
            Case "I, II, III, ..."
                Return WdNoteNumberStyle.wdNoteNumberStyleUppercaseRoman
            Case Else
                Return -1
        End Select
    End Function

    ''' <summary>
    ''' 删除尾注分隔符及尾注延续分隔符
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub DelEndnoteSeparators()
        '获取视图
        With wdObj
            ' The view is switched to normal first. The change applies to the active pane when no
            ' special pane is split, and to the whole window otherwise.
            If .ActiveWindow.View.SplitSpecial = Word.WdSpecialPane.wdPaneNone Then
                .ActiveWindow.ActivePane.View.Type = Word.WdViewType.wdNormalView
            Else
                .ActiveWindow.View.Type = Word.WdViewType.wdNormalView
            End If

            '显示尾注
            If .ActiveWindow.ActivePane.View.Type = Word.WdViewType.wdPrintView Or
            .ActiveWindow.ActivePane.View.Type = Word.WdViewType.wdWebView Or
            .ActiveWindow.ActivePane.View.Type = Word.WdViewType.wdPrintPreview Then
                ' In print, web or preview layouts the endnotes are reached through SeekView;
                ' otherwise they open in a split pane.
                .ActiveWindow.View.SeekView = Word.WdSeekView.wdSeekEndnotes
            Else
                .ActiveWindow.View.SplitSpecial = Word.WdSpecialPane.wdPaneEndnotes
            End If

            '删除尾注分隔符（分隔线）
            '回复Office官网文档（https://support.office.com/zh-cn/article/添加、更改或删除脚注和尾注分隔线-789b51b2-df48-4afe-a607-b7643393c1bc）
            .ActiveWindow.View.SplitSpecial = Word.WdSpecialPane.wdPaneEndnoteSeparator
            ' Opening the separator pane puts the selection on its content. The two deletions run
            ' only when that content starts with the character code tested, so a pane already
            ' emptied is left alone.
            If AscW(.Selection.Text) = 3 Then
                .Selection.Delete(Word.WdUnits.wdCharacter, 1)
                .Selection.Delete(Word.WdUnits.wdCharacter, 1)
                With .Selection.ParagraphFormat
                    ' The remaining paragraph is set to exactly 4 points so that it takes little
                    ' vertical space.
                    .LineSpacingRule = Word.WdLineSpacing.wdLineSpaceExactly
                    .LineSpacing = 4
                End With
            End If

            '删除尾注延续分隔符（分隔线）
            '回复Office官网文档（https://support.office.com/zh-cn/article/添加、更改或删除脚注和尾注分隔线-789b51b2-df48-4afe-a607-b7643393c1bc）
            .ActiveWindow.View.SplitSpecial = Word.WdSpecialPane.wdPaneEndnoteContinuationSeparator
            ' The continuation separator pane gets the same treatment, keyed on a different
            ' character code.
            If AscW(.Selection.Text) = 4 Then
                .Selection.Delete(Word.WdUnits.wdCharacter, 1)
                .Selection.Delete(Word.WdUnits.wdCharacter, 1)
                With .Selection.ParagraphFormat
                    .LineSpacingRule = Word.WdLineSpacing.wdLineSpaceExactly
                    .LineSpacing = 4
                End With
            End If

            ' Finally the layout returns to print view, again applied to the pane or the window
            ' depending on whether a special pane is split.
            If .ActiveWindow.View.SplitSpecial = Word.WdSpecialPane.wdPaneNone Then
                .ActiveWindow.ActivePane.View.Type = Word.WdViewType.wdPrintView
            Else
                .ActiveWindow.View.Type = Word.WdViewType.wdPrintView
            End If
        End With
    End Sub

#End Region

End Class
