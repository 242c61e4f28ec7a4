' Inserts circled numbers into a Word or WPS document: one at the selection, one overlaid on
' selected text through an EQ field, or one before each selected table cell or paragraph. Each
' entry point copies the circle settings from the current template's thesisFootNotes group through
' a FillParams routine, derives a stroke width from the font size, then passes everything with a
' target range to DrawCircledNumber. The shared state is wdObj with its Selection, the wpsVersion
' flag that changes cursor steps and messages, and the batch progress form. Helpers read a
' bookmark name from REF field text and find the field around a range.
Option Strict Off
Option Explicit On

Imports System.Text.RegularExpressions
Imports NumberInCircle.ModTypeDef
Imports Microsoft.Office.Interop

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    '这是vba中的参数，表示是wps版还是word版
    '显示执行过程的Form，其窗体类型为ProgressForm


    '输入调用参数
    Private Sub FillParams4CircledNumNormal(ByRef curTS As TemplateSetup, ByRef fontName As String, _
                                        ByRef width As Single, ByRef superScript As Boolean, _
                                        ByRef mr As Single, ByRef md As Single, ByRef s2d As Single, ByRef s3d As Single, ByRef sc As Single, _
                                        ByRef color As Integer, ByRef color2 As Integer, ByRef inverse As Boolean, _
                                        ByRef largeCircle As Boolean, ByRef longCircle As Boolean, ByRef doubleCircle As Boolean, _
                                        ByRef fillTens As Boolean, ByRef fillHundreds As Boolean, ByRef boldCircle As Boolean, ByRef boldNormal As Boolean, _
                                        ByRef superScriptLoc As Integer)
        ' Copies the thesisFootNotes settings into the caller's ByRef variables, using the
        ' normal-text font size. It also computes the stroke width from the template's own
        ' superscript flag: 0.2 pt per 12 pt of font for superscript and 0.4 pt otherwise, rounded
        ' to two decimals. For example, 9 pt gives 0.15 or 0.3.
        Dim fs As Single
        With curTS.thesisFootNotes
            fontName = .fontName
            ' The size is kept locally only to derive the width below. The caller does not receive
            ' it.
            fs = GetFontSizeAsSingle(.fontSizeNormal)
            superScript = .superScriptNormal
            mr = CSng(.moveRight)
            md = CSng(.moveDown)
            s2d = CSng(.shrink2Digits)
            s3d = CSng(.shrink3Digits)
            sc = CSng(.shrinkCircle)
            color = .circleColor
            color2 = .numberColor
            inverse = .inverse
            largeCircle = .largeCircle
            longCircle = .longCircle
            doubleCircle = .doubleCircle
            fillTens = .fillTens
            fillHundreds = .fillHundreds
            boldCircle = .boldCircle
            boldNormal = .boldNormal
            superScriptLoc = .superScriptLoc
        End With
        ' The superscript flag here comes from superScriptNormal in the template, not from the
        ' caller, so the width always follows the stored setting.
        If superScript Then
            width = CSng(System.Math.Round(0.2F * fs / 12.0F, 2))
        Else
            width = CSng(System.Math.Round(0.4F * fs / 12.0F, 2))
        End If
    End Sub
    '输入调用参数
    Private Sub FillParams4CircledNumFootnote2(ByRef curTS As TemplateSetup, ByRef fontName As String, _
                                        ByRef mr As Single, ByRef md As Single, ByRef s2d As Single, ByRef s3d As Single, ByRef sc As Single, _
                                        ByRef color As Integer, ByRef color2 As Integer, ByRef inverse As Boolean, ByRef fs As Single, _
                                        ByRef largeCircle As Boolean, ByRef longCircle As Boolean, ByRef doubleCircle As Boolean, _
                                        ByRef fillTens As Boolean, ByRef fillHundreds As Boolean, ByRef boldCircle As Boolean, ByRef boldNormal As Boolean, _
                                        ByRef superScriptLoc As Integer)
        ' Same settings as FillParams4CircledNumNormal2, except the font size is taken from
        ' fontSizeFootnote. The size is returned through fs, and no width is computed. Callers
        ' must derive the width themselves from their own superscript flag.
        With curTS.thesisFootNotes
            fontName = .fontName
            fs = GetFontSizeAsSingle(.fontSizeFootnote)
            mr = CSng(.moveRight)
            md = CSng(.moveDown)
            s2d = CSng(.shrink2Digits)
            s3d = CSng(.shrink3Digits)
            sc = CSng(.shrinkCircle)
            color = .circleColor
            color2 = .numberColor
            inverse = .inverse
            largeCircle = .largeCircle
            longCircle = .longCircle
            doubleCircle = .doubleCircle
            fillTens = .fillTens
            fillHundreds = .fillHundreds
            boldCircle = .boldCircle
            boldNormal = .boldNormal
            superScriptLoc = .superScriptLoc
        End With
    End Sub

    Private Sub FillParams4CircledNumNormal2(ByRef curTS As TemplateSetup, ByRef fontName As String, _
                                        ByRef mr As Single, ByRef md As Single, ByRef s2d As Single, ByRef s3d As Single, ByRef sc As Single, _
                                        ByRef color As Integer, ByRef color2 As Integer, ByRef inverse As Boolean, ByRef fs As Single, _
                                        ByRef largeCircle As Boolean, ByRef longCircle As Boolean, ByRef doubleCircle As Boolean, _
                                        ByRef fillTens As Boolean, ByRef fillHundreds As Boolean, ByRef boldCircle As Boolean, ByRef boldNormal As Boolean, _
                                        ByRef superScriptLoc As Integer)
        ' Copies the same thesisFootNotes settings as the footnote variant but returns the
        ' normal-text font size. The caller computes the width.
        With curTS.thesisFootNotes
            fontName = .fontName
            fs = GetFontSizeAsSingle(.fontSizeNormal)
            mr = CSng(.moveRight)
            md = CSng(.moveDown)
            s2d = CSng(.shrink2Digits)
            s3d = CSng(.shrink3Digits)
            sc = CSng(.shrinkCircle)
            color = .circleColor
            color2 = .numberColor
            inverse = .inverse
            largeCircle = .largeCircle
            longCircle = .longCircle
            doubleCircle = .doubleCircle
            fillTens = .fillTens
            fillHundreds = .fillHundreds
            boldCircle = .boldCircle
            boldNormal = .boldNormal
            superScriptLoc = .superScriptLoc
        End With
    End Sub

    ''' <summary>
    ''' Draws one circled number at a given range. bNote chooses the footnote or normal-text
    ''' parameter set, and the superscript flag comes from the template rather than from the caller.
    ''' noNum is always passed as False, so the number text is drawn.
    ''' </summary>
    Friend Sub InsertCircledNum(ByVal num As Integer, ByVal bNote As Boolean, ByVal rng As Word.Range)

        Dim fontName As String = ""
        Dim color As Integer
        Dim color2 As Integer
        Dim superScript As Boolean
        Dim moveRight As Single
        Dim moveDown As Single
        Dim shrink2Digits As Single
        Dim shrink3Digits As Single
        Dim inverse As Boolean
        Dim width As Single
        Dim shrinkCircle As Single
        Dim largeCircle As Boolean
        Dim longCircle As Boolean
        Dim doubleCircle As Boolean
        Dim fillTens As Boolean
        Dim fillHundreds As Boolean
        Dim boldCircle As Boolean
        Dim boldNormal As Boolean
        Dim superScriptLoc As Integer
        Dim curTS As TemplateSetup = ThesisTemplateSetups(CurTemplateSetupID)

        '在脚注中插入带圈的数字
        If bNote Then
            ' The footnote filler also sets width and superScript, so both are ready for
            ' DrawCircledNumber without further computation.
            FillParams4CircledNumFootnote(curTS, fontName, width, superScript, _
                                          moveRight, moveDown, _
                                          shrink2Digits, shrink3Digits, shrinkCircle, _
                                          color, color2, inverse, _
                                          largeCircle, longCircle, doubleCircle, _
                                          fillTens, fillHundreds, boldCircle, boldNormal, superScriptLoc)
            '在正文中插入带圈的数字
        Else

            FillParams4CircledNumNormal(curTS, fontName, width, superScript, _
                                     moveRight, moveDown, _
                                     shrink2Digits, shrink3Digits, shrinkCircle, _
                                     color, color2, inverse, _
                                     largeCircle, longCircle, doubleCircle, _
                                     fillTens, fillHundreds, boldCircle, boldNormal, _
                                     superScriptLoc)
        End If

        DrawCircledNumber(CStr(num), fontName, width, superScript, _
                moveRight, moveDown, shrink2Digits, shrink3Digits, shrinkCircle, color, color2, inverse, _
                largeCircle, longCircle, doubleCircle, _
                fillTens, fillHundreds, rng, False, boldCircle, boldNormal, _
                superScriptLoc)
    End Sub

    ''' <summary>
    ''' Reports whether the current selection contains table cells. Reading Selection.Cells throws
    ''' when the selection is outside a table, and that exception is treated as "no cells".
    ''' </summary>
    Private Function IsTableCellSelected() As Boolean
        Dim cellCount As Integer
        Try
            cellCount = wdObj.Selection.Cells.Count
        Catch ex As Exception
            Return False
        End Try
        If cellCount > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Routes a batch insert to the table-cell version when cells are selected, and to the
    ''' paragraph version otherwise. num is the first number to use.
    ''' </summary>
    Friend Sub BatchInsertCircledNum(ByVal num As Integer, ByVal superScript As Boolean, ByVal noNum As Boolean)
        If IsTableCellSelected() Then
            BatchInsertCircledNum4Cells(num, superScript, noNum)
        Else
            BatchInsertCircledNum4Paras(num, superScript, noNum)
        End If
    End Sub
    '对所选中的单元格插入带圈的数字
    Friend Sub BatchInsertCircledNum4Cells(ByVal num As Integer, ByVal superScript As Boolean, ByVal noNum As Boolean)
        ' Puts one circled number at the start of each selected table cell, counting up from num,
        ' and reports completion or the exception text in a message box.
        Dim msg As String
        Dim info As String
        Dim fontName As String = ""
        Dim color As Integer
        Dim color2 As Integer
        Dim moveRight As Single
        Dim moveDown As Single
        Dim shrink2Digits As Single
        Dim shrink3Digits As Single
        Dim inverse As Boolean
        Dim fontSize As Single
        Dim width As Single
        Dim shrinkCircle As Single
        Dim largeCircle As Boolean
        Dim longCircle As Boolean
        Dim doubleCircle As Boolean
        Dim fillTens As Boolean
        Dim fillHundreds As Boolean
        Dim boldCircle As Boolean
        Dim boldNormal As Boolean
        Dim superScriptLoc As Integer
        Dim curTS As TemplateSetup = ThesisTemplateSetups(CurTemplateSetupID)

        FillParams4CircledNumNormal2(curTS, fontName, moveRight, moveDown, _
                                     shrink2Digits, shrink3Digits, shrinkCircle, _
                                     color, color2, inverse, fontSize, _
                                     largeCircle, longCircle, doubleCircle, _
                                     fillTens, fillHundreds, boldCircle, boldNormal, _
                                     superScriptLoc)
        ' The caller's superScript flag decides the width here. For a 12 pt font the width is 0.2
        ' when superscript and 0.4 otherwise.
        If superScript = True Then      '上标小圈，细线
            width = CSng(System.Math.Round(0.2F * fontSize / 12.0F, 2))
        Else
            width = CSng(System.Math.Round(0.4F * fontSize / 12.0F, 2))
        End If

        '遍历所有所选中的单元格，在其中的内容之前插入一个圆圈数字
        Dim oCells As Word.Cells = wdObj.Selection.Cells
        Dim oCell As Word.Cell
        ShowPrgsForm(My.Resources.TadStrings.msgBatInsCircledNumbersOn, oCells.Count, False, False)
        ' Setting TopMost on and then off brings the progress form to the front without keeping it
        ' above other windows.
        prgsForm.TopMost = True
        prgsForm.TopMost = False
        Try
            For Each oCell In oCells
                Dim rng As Word.Range
                rng = oCell.Range
                ' Centring the baseline for the whole cell keeps the drawn circle vertically
                ' aligned with the text beside it.
                rng.ParagraphFormat.BaseLineAlignment = Word.WdBaselineAlignment.wdBaselineAlignCenter

                ' Take the cell's first character. If it holds an inline shape, it is deleted so
                ' the new number takes its place instead of appearing next to it. Otherwise the
                ' range is collapsed back to an insertion point before the cell content.
                rng.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                rng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                If rng.InlineShapes.Count Then
                    rng.Delete()
                Else
                    rng.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                End If
                DrawCircledNumber(CStr(num), fontName, width, superScript, moveRight, moveDown, shrink2Digits, shrink3Digits, _
                                    shrinkCircle, color, color2, inverse, largeCircle, _
                                    longCircle, doubleCircle, fillTens, fillHundreds, rng, noNum, boldCircle, boldNormal, superScriptLoc)
                ' Moves the range start one character forward, past the number just drawn.
                rng.MoveStart(Word.WdUnits.wdCharacter, 1)

                prgsForm.IncrePrgs()
                '序号超过999时不再递增
                If num < 999 Then num = num + 1
            Next
            ' Reached only when every cell succeeded. Any exception ends the loop early, and its
            ' message is shown instead.
            msg = My.Resources.TadStrings.msgBatInsCircledNumbersComplete
            info = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        Catch ex As Exception
            msg = ex.Message
            info = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        End Try
        ' Runs on both the success and the failure path, so screen updating is turned back on and
        ' the progress form is closed even after an error.
        wdObj.ScreenUpdating = True
        prgsForm.Close()
        DisposeFormAndEmptySpace(prgsForm)
        TadShowMsg(msg, info, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
        ActivateWdObj2(wdObj)
    End Sub
    '对当前选定内容的所有段落插入带圈的数字
    Friend Sub BatchInsertCircledNum4Paras(ByVal num As Integer, ByVal superScript As Boolean, ByVal noNum As Boolean)
        ' Puts a circled number before each paragraph of the selection, counting up from num. It
        ' gives the paragraphs a hanging indent and places a tab after each number so the text
        ' lines up.
        Dim msg As String
        Dim info As String
        Dim fontName As String = ""
        Dim color As Integer
        Dim color2 As Integer
        Dim moveRight As Single
        Dim moveDown As Single
        Dim shrink2Digits As Single
        Dim shrink3Digits As Single
        Dim inverse As Boolean
        Dim fontSize As Single
        Dim width As Single
        Dim shrinkCircle As Single
        Dim largeCircle As Boolean
        Dim longCircle As Boolean
        Dim doubleCircle As Boolean
        Dim fillTens As Boolean
        Dim fillHundreds As Boolean
        Dim boldCircle As Boolean
        Dim boldNormal As Boolean
        Dim superScriptLoc As Integer
        Dim curTS As TemplateSetup = ThesisTemplateSetups(CurTemplateSetupID)

        FillParams4CircledNumNormal2(curTS, fontName, moveRight, moveDown, _
                                     shrink2Digits, shrink3Digits, shrinkCircle, _
                                     color, color2, inverse, fontSize, _
                                     largeCircle, longCircle, doubleCircle, _
                                     fillTens, fillHundreds, boldCircle, boldNormal, _
                                     superScriptLoc)
        If superScript = True Then      '上标小圈，细线
            width = CSng(System.Math.Round(0.2F * fontSize / 12.0F, 2))
        Else
            width = CSng(System.Math.Round(0.4F * fontSize / 12.0F, 2))
        End If

        Dim rng As Microsoft.Office.Interop.Word.Range
        Dim Paras As Microsoft.Office.Interop.Word.Paragraphs
        Dim Para As Microsoft.Office.Interop.Word.Paragraph
        Dim paraCount As Integer


        '对当前选定的内容分段落设置左缩进
        rng = wdObj.Selection.Range
        Paras = rng.Paragraphs
        paraCount = Paras.Count
        ' The progress maximum is the paragraph count taken before any number is inserted.
        ShowPrgsForm(My.Resources.TadStrings.msgBatInsCircledNumbersOn, paraCount, False, False)
        prgsForm.TopMost = True
        prgsForm.TopMost = False

        Try
            With rng.ParagraphFormat
                ' A 0.74 cm left indent with a -0.74 cm first-line indent makes the first line
                ' start at the margin. The number sits there, and the wrapped lines align at 0.74
                ' cm.
                .LeftIndent = wdObj.CentimetersToPoints(0.74)
                .FirstLineIndent = wdObj.CentimetersToPoints(-0.74)
                .BaseLineAlignment = Word.WdBaselineAlignment.wdBaselineAlignCenter
            End With

            For Each Para In Paras
                rng = Para.Range
                ' Same start-of-paragraph handling as for cells: an existing inline shape in the
                ' first character is replaced, otherwise insertion happens at the paragraph start.
                rng.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                rng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                If rng.InlineShapes.Count Then
                    rng.Delete()
                Else
                    rng.Collapse(Word.WdCollapseDirection.wdCollapseStart)
                End If
                DrawCircledNumber(CStr(num), fontName, width, superScript, moveRight, moveDown, shrink2Digits, shrink3Digits, _
                                    shrinkCircle, color, color2, _
                                    inverse, largeCircle, longCircle, _
                                    doubleCircle, fillTens, fillHundreds, rng, noNum, boldCircle, boldNormal, _
                                    superScriptLoc)
                rng.MoveStart(Word.WdUnits.wdCharacter, 1)

                ' A tab is added only when one is not already there, so running the batch again
                ' does not stack tabs.
                If rng.Characters.First.Text <> vbTab Then                '如果第一个字符不是Tab字符
                    rng.InsertAfter(vbTab)                           '插入一个Tab符，为了增加段落缩进范围
                End If
                prgsForm.IncrePrgs()
                '序号超过999时不再递增
                If num < 999 Then num = num + 1
            Next
            ' Leaves the selection on the range from the last paragraph processed.
            rng.Select()
            msg = My.Resources.TadStrings.msgBatInsCircledNumbersComplete
            info = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        Catch ex As Exception
            msg = ex.Message
            info = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        End Try
        wdObj.ScreenUpdating = True
        prgsForm.Close()
        DisposeFormAndEmptySpace(prgsForm)
        TadShowMsg(msg, info, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
        ActivateWdObj2(wdObj)
    End Sub

    ''' <summary>
    ''' Deletes the selected content and rebuilds it inside an EQ overlay field, "eq
    ''' \o\ac(circle,content)". The selection is saved as WordOpenXML so it can be reinserted with
    ''' its formatting. The cursor moves below depend on the exact characters Fields.Add produces,
    ''' so their counts must not change.
    ''' </summary>
    Friend Sub InsertCircleSuperscriptWithSel(ByVal num As Integer, ByVal superScript As Boolean, ByVal noNum As Boolean)
        Dim oSel As Word.Selection = wdObj.Selection
        Dim oField As Word.Field
        Dim oRng As Word.Range
        Dim xmlCode As String
        ' Recording is paused around the XML read, so capturing the selection is not recorded as a
        ' user action.
        CustomRecordPause()
        xmlCode = oSel.WordOpenXML
        CustomRecordResume()
        oSel.Delete()
        ' Field codes are shown so that the cursor moves inside the code text "eq \o\ac(,)"
        ' instead of over the field result.
        oField = oSel.Document.Fields.Add(oSel.Range, Word.WdFieldType.wdFieldEmpty, "eq \o\ac(,)", False)
        oField.ShowCodes = True
        oSel.MoveLeft(Word.WdUnits.wdCharacter, 2)    '光标定位到域结果起始处
        ' Per the existing comment, this removes the default "#" placeholder that sits before the
        ' comma.
        oSel.Delete(Word.WdUnits.wdCharacter, 1) '删除默认的"#"号
        oSel.MoveLeft(Word.WdUnits.wdCharacter, 2)    '光标定位到域结果起始处

        ' With three arguments this resolves to the selection-based overload below. It draws the
        ' circle as the first argument of \ac, and the parameter set depends on the story type.
        InsertCircledNum(num, superScript, noNum)
        oSel.MoveRight(Word.WdUnits.wdCharacter, 1)
        ' After stepping past the comma, the saved content becomes the second argument, so the
        ' content is overlaid on the circle.
        oSel.InsertXML(xmlCode)
        ' RemoveParaSign is skipped in WPS. In Word, this presumably removes a paragraph mark
        ' carried by the inserted XML, judging by the name.
        If Not wpsVersion Then RemoveParaSign(oSel.Range)
        oSel.MoveRight(Word.WdUnits.wdCharacter, 2)
        ' The entire field code is made superscript, so the overlay is displayed raised.
        oRng = oField.Code
        oRng.Font.Superscript = True
        oField.ShowCodes = False
        oSel = Nothing
    End Sub

    ''' <summary>
    ''' Same EQ overlay as InsertCircleSuperscriptWithSel but without superscripting the code. WPS
    ''' and Word need different cursor steps.
    ''' </summary>
    Friend Sub InsertCircledWithSel(ByVal num As Integer, ByVal superScript As Boolean, ByVal noNum As Boolean)
        Dim oSel As Word.Selection = wdObj.Selection
        Dim oField As Word.Field
        Dim xmlCode As String
        CustomRecordPause()
        xmlCode = oSel.WordOpenXML
        CustomRecordResume()
        oSel.Delete()
        oField = oSel.Document.Fields.Add(oSel.Range, Word.WdFieldType.wdFieldEmpty, "eq \o\ac(,)", False)
        oField.ShowCodes = True
        If wpsVersion Then
            ' In WPS, three moves left reach the argument start. No "#" placeholder is deleted on
            ' this path, and RemoveParaSign is not called.
            oSel.MoveLeft(Word.WdUnits.wdCharacter, 3)    '光标定位到域结果起始处

            InsertCircledNum(num, superScript, noNum)
            oSel.MoveRight(Word.WdUnits.wdCharacter, 1)
            oSel.InsertXML(xmlCode)

            oSel.MoveRight(Word.WdUnits.wdCharacter, 2)
        Else
            ' In Word, move left two, delete the "#" placeholder, then move left two more to reach
            ' the start of the first \ac argument.
            oSel.MoveLeft(Word.WdUnits.wdCharacter, 2)    '光标定位到域结果起始处
            oSel.Delete(Word.WdUnits.wdCharacter, 1) '删除默认的"#"号
            oSel.MoveLeft(Word.WdUnits.wdCharacter, 2)    '光标定位到域结果起始处

            InsertCircledNum(num, superScript, noNum)
            oSel.MoveRight(Word.WdUnits.wdCharacter, 1)
            oSel.InsertXML(xmlCode)
            RemoveParaSign(oSel.Range)

            oSel.MoveRight(Word.WdUnits.wdCharacter, 2)
        End If
        oField.ShowCodes = False
        oSel = Nothing
    End Sub

    ''' <summary>
    ''' Inserts a nested field, { { SEQ seqName } }, at the selection and leaves the cursor just
    ''' after it. The outer empty field's code is cleared first so that only the SEQ field sits
    ''' inside it.
    ''' </summary>
    Private Sub AddSeqField(ByVal seqName As String)
        Dim oSel As Word.Selection = wdObj.Selection

        Dim oField1st As Word.Field
        Dim oField2nd As Word.Field
        Dim oRng As Word.Range
        oField1st = oSel.Document.Fields.Add(oSel.Range, Word.WdFieldType.wdFieldEmpty, "", False)
        oRng = oField1st.Code
        oRng.Text = ""
        ' PreserveFormatting is True for the inner SEQ field, while the outer field was created
        ' with False.
        oField2nd = oSel.Document.Fields.Add(oRng, Word.WdFieldType.wdFieldEmpty, "SEQ " & seqName, True)
        ' Selecting the outer field and collapsing to its end puts the insertion point after the
        ' whole construct, ready for the circle that follows.
        oField1st.Select()
        oSel.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
        oField1st.ShowCodes = False
        oSel = Nothing
    End Sub

    ''' <summary>
    ''' Draws one circled number at the selection. Footnote or normal parameters are chosen by the
    ''' story the selection is in, and the width follows the caller's superScript flag. When
    ''' seqField is set, a SEQ field is inserted first and the circle goes after it.
    ''' </summary>
    Friend Sub InsertCircledNum(ByVal num As Integer, ByVal superScript As Boolean, ByVal noNum As Boolean, _
                                Optional ByVal seqField As Boolean = False, Optional ByVal seqName As String = "")
        Dim isFootnote As Boolean
        Dim fontName As String = ""
        Dim color As Integer
        Dim color2 As Integer
        Dim moveRight As Single
        Dim moveDown As Single
        Dim shrink2Digits As Single
        Dim shrink3Digits As Single
        Dim inverse As Boolean
        Dim fontSize As Single
        Dim width As Single
        Dim shrinkCircle As Single
        Dim largeCircle As Boolean
        Dim longCircle As Boolean
        Dim doubleCircle As Boolean
        Dim fillTens As Boolean
        Dim fillHundreds As Boolean
        Dim boldCircle As Boolean
        Dim boldNormal As Boolean
        Dim superScriptLoc As Integer
        Dim curTS As TemplateSetup = ThesisTemplateSetups(CurTemplateSetupID)

        ' True for any story other than the main text, so footnotes, endnotes and other stories
        ' all use the footnote font size.
        isFootnote = IsSelNotInNormal()
        If isFootnote Then
            FillParams4CircledNumFootnote2(curTS, fontName, moveRight, moveDown, _
                                           shrink2Digits, shrink3Digits, shrinkCircle, _
                                           color, color2, inverse, fontSize, _
                                           largeCircle, longCircle, doubleCircle, _
                           fillTens, fillHundreds, boldCircle, boldNormal, _
                           superScriptLoc)

        Else
            FillParams4CircledNumNormal2(curTS, fontName, moveRight, moveDown, _
                                         shrink2Digits, shrink3Digits, shrinkCircle, _
                                         color, color2, inverse, fontSize, _
                                         largeCircle, longCircle, doubleCircle, _
                                         fillTens, fillHundreds, boldCircle, boldNormal, _
                                         superScriptLoc)

        End If

        If superScript = True Then      '上标小圈，细线
            width = CSng(System.Math.Round(0.2F * fontSize / 12.0F, 2))
        Else
            width = CSng(System.Math.Round(0.4F * fontSize / 12.0F, 2))
        End If

        Dim rng As Word.Range
        Dim sel As Word.Selection
        sel = wdObj.Selection
        ' AddSeqField must run before sel.Range is read. Otherwise the circle would be drawn at
        ' the old position, before the field.
        If seqField Then AddSeqField(seqName)
        rng = sel.Range
        DrawCircledNumber(CStr(num), fontName, width, superScript, moveRight, moveDown, shrink2Digits, shrink3Digits, _
                            shrinkCircle, color, color2, inverse, largeCircle, _
                            longCircle, doubleCircle, fillTens, fillHundreds, rng, noNum, boldCircle, boldNormal, _
                            superScriptLoc)
        ' Steps past the drawn number so that later typing goes after it.
        sel.MoveRight(Word.WdUnits.wdCharacter, 1)
        If Not superScript Then
            ' Non-superscript circles share the line with text, so the paragraph baseline is
            ' centred. Superscript circles leave the paragraph alignment unchanged.
            sel.ParagraphFormat.BaseLineAlignment = Word.WdBaselineAlignment.wdBaselineAlignCenter
        End If
        sel = Nothing
    End Sub

    ''' <summary>
    ''' 选定内容不在正文中（如在脚注或尾注正文中）
    ''' </summary>
    Private Function IsSelNotInNormal() As Boolean
        ' Compares the selection's story type with the main text story. Headers, text boxes and
        ' comment stories also count as "not normal".
        Return wdObj.Selection.StoryType <> Word.WdStoryType.wdMainTextStory
    End Function

    ''' <summary>
    ''' Replaces a plain note number that ends at the selection with a field whose code holds the
    ''' original number and whose result shows a circled number. numRng must contain only digits,
    ''' because Integer.Parse throws on anything else.
    ''' </summary>
    Private Sub AddCR4FootNoteCircledNum(ByVal numRng As Microsoft.Office.Interop.Word.Range)
        Dim fontName As String = ""
        Dim color As Integer
        Dim color2 As Integer
        Dim superScript As Boolean
        Dim moveRight As Single
        Dim moveDown As Single
        Dim shrink2Digits As Single
        Dim shrink3Digits As Single
        Dim inverse As Boolean
        Dim width As Single
        Dim shrinkCircle As Single
        Dim largeCircle As Boolean
        Dim longCircle As Boolean
        Dim doubleCircle As Boolean
        Dim fillTens As Boolean
        Dim fillHundreds As Boolean
        Dim boldCircle As Boolean
        Dim boldNormal As Boolean
        Dim superScriptLoc As Integer
        Dim curTS As TemplateSetup = ThesisTemplateSetups(CurTemplateSetupID)
        Dim rng As Microsoft.Office.Interop.Word.Range
        Dim sel As Microsoft.Office.Interop.Word.Selection = wdObj.Selection
        rng = sel.Range
        Dim numString As String = numRng.Text
        Dim num As Integer = Integer.Parse(numString)
        ' Extends the selection backwards by the length of the number text, so the selection must
        ' end right after that number. For "12" it moves back two characters.
        rng.MoveStart(Word.WdUnits.wdCharacter, -numString.Length)
        rng.Select()
        CustomRecordPause()
        Dim xmlCode As String = sel.WordOpenXML
        CustomRecordResume()
        sel.Delete()
        ' An empty field is added over the deleted number. The saved XML of the number then goes
        ' into the field code, so the original number is kept inside the field.
        Dim fld As Microsoft.Office.Interop.Word.Field = _
            sel.Document.Fields.Add(rng, Microsoft.Office.Interop.Word.WdFieldType.wdFieldEmpty, , False)
        fld.ShowCodes = True
        rng = fld.Code
        rng.InsertXML(xmlCode)

        If Not wpsVersion Then RemoveParaSign(rng)
        ' The field result is what is displayed. After the codes are hidden it is selected, and
        ' DrawCircledNumber draws into it through sel.Range.
        rng = fld.Result

        fld.ShowCodes = False
        rng.Select()

        ' Despite the footnote context, the normal-text filler is used, so the width and font size
        ' follow the normal-text settings and the template's superscript flag.
        FillParams4CircledNumNormal(curTS, fontName, width, superScript, _
                                     moveRight, moveDown, _
                                     shrink2Digits, shrink3Digits, shrinkCircle, _
                                     color, color2, inverse, _
                                     largeCircle, longCircle, doubleCircle, _
                                     fillTens, fillHundreds, boldCircle, boldNormal, _
                                     superScriptLoc)

        DrawCircledNumber(CStr(num), fontName, width, superScript, _
            moveRight, moveDown, shrink2Digits, shrink3Digits, shrinkCircle, color, color2, inverse, _
            largeCircle, longCircle, doubleCircle, _
            fillTens, fillHundreds, sel.Range, False, boldCircle, boldNormal, superScriptLoc)

        sel.MoveRight(Word.WdUnits.wdCharacter, 1)

        sel = Nothing
    End Sub

    ''' <summary>
    ''' Both warnings use the same WPS or Word note title chosen from wpsVersion, and neither has an
    ''' owner form.
    ''' </summary>
    Private Sub ShowMsgAddEndNoteInWrongPlace()
        TadShowMsg(My.Resources.TadStrings.msgAddEndNoteInWrongPlace, IIf(wpsVersion, My.Resources.TadStrings.msgNoteWPS, My.Resources.TadStrings.msgNoteWord), MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Nothing)
    End Sub

    Private Sub ShowMsgAddFootNoteInWrongPlace()
        TadShowMsg(My.Resources.TadStrings.msgAddFootNoteInWrongPlace, IIf(wpsVersion, My.Resources.TadStrings.msgNoteWPS, My.Resources.TadStrings.msgNoteWord), MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Nothing)
    End Sub

    ''' <summary>
    ''' Splits field text on spaces and returns the second token when it begins with "_Ref",
    ''' ignoring case. Otherwise it returns an empty string. For "REF _Ref12 \h" the result is
    ''' "_Ref12". The text must contain at least two tokens, or indexing parts(1) throws.
    ''' </summary>
    Private Function GetBmName4mCrField(ByVal fldText As String) As String
        Dim reRefMark As New Regex("^_Ref", RegexOptions.IgnoreCase)
        Dim parts() As String = fldText.Split(New String() {" "}, StringSplitOptions.RemoveEmptyEntries)
        If reRefMark.IsMatch(parts(1)) Then
            Return parts(1)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Returns the first field in the range's first paragraph whose span contains the range, or
    ''' Nothing. Only that paragraph's fields are checked.
    ''' </summary>
    Private Function GetFld4mInnerRngV0(ByVal rng As Word.Range) As Word.Field

        Dim flds As Word.Fields = rng.Paragraphs(1).Range.Fields
        Dim ifld As Word.Field
        Dim fldStart As Integer
        Dim fldEnd As Integer
        For Each ifld In flds
            fldStart = ifld.Code.Start
            fldEnd = ifld.Result.End
            ' The -1 lets the range start on the field-begin character just before the code. For
            ' code starting at 101 and result ending at 120, a range 100..110 matches, but
            ' 100..120 does not, because the end must be strictly inside.
            If rng.Start >= fldStart - 1 AndAlso rng.End < fldEnd Then
                Return ifld
            End If
        Next
        Return Nothing
    End Function
End Class
