Imports Strings = NumberInCircle.My.Resources.TadStrings

Public Class SortTests
    ' Shows the sort form as the Addin* call does, sets it as a user would and presses OK.
    Private Shared Function AnswerSortForm(footnotes As Boolean, setUp As Action(Of CircledNumSortForm)) As CircledNumSortForm
        Dim f As New CircledNumSortForm(footnotes)
        AddHandler f.Shown, Sub()
                                f.nudStartNum.Value = 1
                                f.cboSortRangeType.SelectedIndex = 0
                                f.rdoRestartContinuous.Checked = True
                                f.chkRemoveCirclesInBatch.Checked = False
                                setUp(f)
                                f.btnOK.PerformClick()
                            End Sub
        Assert.Equal(DialogResult.OK, f.ShowDialog())
        Return f
    End Function

    ' Circled notes behind "a" and "d", then one before both; a cross-reference to that last one.
    Private Shared Function OutOfOrder(endnotes As Boolean) As Engine
        Dim e As New Engine("abc", "def", "ghi")
        For Each p In {1, 5, 0}
            ' The literal 5 only marks the "d" case; the position is computed as the index of "d"
            ' plus one, which is 4 + 1 = 5 in "abc\rdef\rghi".
            e.Caret(If(p = 5, e.Doc.Content.Text.IndexOf("d") + 1, p))
            ' The note at position 0 is inserted last, so it becomes note 1 and shifts the other
            ' two to 2 and 3 after their marks were drawn.
            If endnotes Then e.Form.AddinInsertEndNote() Else e.Form.AddinInsertFootNote()
        Next
        ' After the loop, Footnotes(1) or Endnotes(1) is the last note inserted, the one before
        ' "a".
        e.Doc.Bookmarks.Add("_Ref1", If(endnotes, e.Doc.Endnotes(1).Reference, e.Doc.Footnotes(1).Reference))
        Dim h = e.Doc.Content.Text.IndexOf("hi")
        ' The NOTEREF field goes in just before "hi", after "g", and with \h its result is that
        ' note's number as a hyperlink.
        e.Doc.Fields.Add(e.Doc.Range(h, h), Word.WdFieldType.wdFieldNoteRef, "_Ref1 \h", False)
        Return e
    End Function

    ''' <summary>
    ''' Exactly one message box must appear, and its text is returned for the caller to check.
    ''' </summary>
    Private Shared Function RunGo(e As Engine, name As String) As String
        Using a As New DialogAnswerer(DialogResult.OK)
            e.Call(name)
            Return Assert.Single(a.Texts)
        End Using
    End Function

    ' Every circled mark is drawn again; the cross-reference gets its circle showing 1.
    <Fact>
    Public Sub FootnoteSortRedrawsTheCircledMarksInOrder()
        Dim e = OutOfOrder(False)
        Dim before = Pics(e.Doc)
        AnswerSortForm(True, Sub(f)
                             End Sub)
        Assert.Contains(Strings.msgSortFntCircledNumbersCompleted, RunGo(e, "AddinSortFntCircledNumbersGo"))
        ' Each reference is redrawn in document order, and the cross-reference is wrapped in an
        ' outer field followed by a circle picture of its own.
        Assert.Equal("{[fn 1]}[pic]a{[fn 2]}[pic]bc" & vbLf & "d{[fn 3]}[pic]ef" & vbLf & "g{{ NOTEREF _Ref1 \h |1}}[pic]hi" & vbLf & "Footnotes:" & vbLf &
                     "1. {[fn 1]}[pic] " & vbLf & "2. {[fn 2]}[pic] " & vbLf & "3. {[fn 3]}[pic] " & vbLf, Shape(e.Doc))
        ' No picture file from before the sort survives, so every mark has been drawn anew.
        Assert.Empty(Pics(e.Doc).Intersect(before))
    End Sub

    ' Endnote sort, over the notes of the selection (the second and third).
    <Fact>
    Public Sub EndnoteSortOfASelectionRedrawsItsMarks()
        Dim e = OutOfOrder(True)
        Dim before = Pics(e.Doc)
        ' With range type 2, only notes inside the selection are sorted.
        AnswerSortForm(False, Sub(f) f.cboSortRangeType.SelectedIndex = 2)
        ' The selection starts at position 3, which is past the first endnote's reference, so it
        ' covers only the second and third notes.
        e.Doc.Range(3, e.Doc.Content.End).Select()
        Assert.Contains(Strings.msgSortEntCircledNumbersCompleted, RunGo(e, "AddinSortEntCircledNumbersGo"))
        ' The cross-reference points at note 1, which is outside the selection, so it stays plain.
        Assert.Equal("{[en 1]}[pic]a{[en 2]}[pic]bc" & vbLf & "d{[en 3]}[pic]ef" & vbLf & "g{ NOTEREF _Ref1 \h |1}hi" & vbLf & "Endnotes:" & vbLf &
                     "1. {[en 1]}[pic] " & vbLf & "2. {[en 2]}[pic] " & vbLf & "3. {[en 3]}[pic] " & vbLf, Shape(e.Doc))
        Dim after = Pics(e.Doc)
        ' In the dump, the three references' pictures come first and the three note texts'
        ' pictures after them, so indexes 0 and 3 belong to note 1, which lies outside the
        ' selection and keeps its files.
        Assert.Equal({before(0), before(3)}, {after(0), after(3)})
        Assert.Empty({after(1), after(2), after(4), after(5)}.Intersect(before))
    End Sub

    ' Remove circles, after a sort has circled the cross-reference too.
    <Fact>
    Public Sub RemoveCirclesLeavesPlainFootnoteNumbers()
        Dim e = OutOfOrder(False)
        AnswerSortForm(True, Sub(f)
                             End Sub)
        RunGo(e, "AddinSortFntCircledNumbersGo")
        AnswerSortForm(True, Sub(f) f.chkRemoveCirclesInBatch.Checked = True)
        Assert.Contains(Strings.msgRemoveFntNumberCirclesCompleted, RunGo(e, "AddinSortFntCircledNumbersGo"))
        ' The removal pass strips every picture and wrapper field, including the cross-reference's
        ' circle, leaving bare references whose numbers are unchanged.
        Assert.Equal("[fn 1]a[fn 2]bc" & vbLf & "d[fn 3]ef" & vbLf & "g{ NOTEREF _Ref1 \h |1}hi" & vbLf & "Footnotes:" & vbLf &
                     "1. [fn 1] " & vbLf & "2. [fn 2] " & vbLf & "3. [fn 3] " & vbLf, Shape(e.Doc))
    End Sub

    ' Remove circles of the selected endnotes (the second and third): the first keeps its circles.
    <Fact>
    Public Sub RemoveCirclesOfSelectedEndnotes()
        Dim e = OutOfOrder(True)
        AnswerSortForm(False, Sub(f)
                                  f.cboSortRangeType.SelectedIndex = 2
                                  f.chkRemoveCirclesInBatch.Checked = True
                              End Sub)
        e.Doc.Range(3, e.Doc.Content.End).Select()
        Assert.Contains(Strings.msgRemoveEntNumberCirclesCompleted, RunGo(e, "AddinSortEntCircledNumbersGo"))
        ' Only notes 2 and 3 lose their circles, in both the main text and the note texts.
        Assert.Equal("{[en 1]}[pic]a[en 2]bc" & vbLf & "d[en 3]ef" & vbLf & "g{ NOTEREF _Ref1 \h |1}hi" & vbLf & "Endnotes:" & vbLf &
                     "1. {[en 1]}[pic] " & vbLf & "2. [en 2] " & vbLf & "3. [en 3] " & vbLf, Shape(e.Doc))
    End Sub

    ' A start other than 1 forces continuous numbering, from that start.
    <Fact>
    Public Sub SortFormStartOtherThanOneForcesContinuousNumbering()
        Dim e = OutOfOrder(False)
        Dim f = AnswerSortForm(True, Sub(x)
                                         x.rdoRestartSection.Checked = True
                                         x.nudStartNum.Value = 3
                                     End Sub)
        ' Setting the start to 3 disables the restart-by-section option, even though it had been
        ' checked just before.
        Assert.False(f.rdoRestartSection.Enabled)
        Assert.Equal(TAD.NumberingRule.RestartContinuous, e.Form.numRule4Sorting)
        RunGo(e, "AddinSortFntCircledNumbersGo")
        ' The sort writes the forced rule into Word's own footnote options.
        Assert.Equal(Word.WdNumberingRule.wdRestartContinuous, e.Doc.Content.FootnoteOptions.NumberingRule)
        ' Numbering runs 3, 4, 5 from the chosen start, and the cross-reference follows with 3.
        ' Only the main text is checked.
        Assert.StartsWith("{[fn 3]}[pic]a{[fn 4]}[pic]bc" & vbLf & "d{[fn 5]}[pic]ef" & vbLf & "g{{ NOTEREF _Ref1 \h |3}}[pic]hi", Shape(e.Doc))
    End Sub

    <Fact>
    Public Sub EndnoteSortWithoutEndnotesPrompts()
        Dim e = WithPlainFootnotes(False)
        Dim before = Shape(e.Doc)
        AnswerSortForm(False, Sub(f)
                              End Sub)
        ' A document with footnotes only gets the no-endnote prompt and is left as it was.
        Assert.Contains(Strings.msgSortCircledNumbersNoEndnote, RunGo(e, "AddinSortEntCircledNumbersGo"))
        Assert.Equal(before, Shape(e.Doc))
    End Sub

    <Fact>
    Public Sub FootnoteSortUnlicensedShowsItsMessage()
        Dim e = OutOfOrder(False)
        Dim before = Shape(e.Doc)
        Using a As New DialogAnswerer(DialogResult.OK)
            ' The Addin entry is gated by the licence, unlike the Go routine that the other tests
            ' call directly.
            e.Form.AddinSortFntCircledNumbers()
            Assert.Contains(Strings.msgFunctionActiveAfterRegistered, Assert.Single(a.Texts))
        End Using
        Assert.Equal(before, Shape(e.Doc))
    End Sub

    ' Circled SEQ numbers behind "a", "g", then "d".
    Private Shared Function SeqNumbers() As Engine
        Dim e As New Engine("abc", "def", "ghi")
        e.Form.CircleNum.seqField = True
        ' Inserting at "g" before "d" makes the third field land between the first two, so
        ' insertion order differs from document order.
        For Each c In {"a", "g", "d"}
            e.Caret(e.Doc.Content.Text.IndexOf(c) + 1)
            e.Form.AddinInsertCircledNum()
        Next
        Return e
    End Function

    <Fact>
    Public Sub SeqSortRedrawsTheCircledSeqNumbers()
        Dim e = SeqNumbers()
        Dim before = Pics(e.Doc)
        ' The field's name comes from CircleNum, so the expected code holds whatever name the form
        ' uses.
        Dim seq = "{ SEQ " & e.Form.CircleNum.seqName & " \* MERGEFORMAT |"
        e.Call("SortSeqCircledNumbers")
        ' The routine leaves its progress form open, so the test closes it.
        e.Form.prgsForm.Close()
        Assert.Equal("a{" & seq & "1}}[pic]bc" & vbLf & "d{" & seq & "2}}[pic]ef" & vbLf & "g{" & seq & "3}}[pic]hi" & vbLf, Shape(e.Doc))
        Assert.Empty(Pics(e.Doc).Intersect(before))
    End Sub

    <Fact>
    Public Sub SeqSortStopsAtAnUnwrappedSeqField()
        Dim e = SeqNumbers()
        ' An unwrapped SEQ field with the same name is added at the very start of the document,
        ' ahead of all the circled ones.
        e.Doc.Fields.Add(e.Doc.Range(0, 0), Word.WdFieldType.wdFieldEmpty, "SEQ " & e.Form.CircleNum.seqName, False)
        Dim before = e.Doc.Dump()
        Using a As New DialogAnswerer(DialogResult.OK)
            e.Call("SortSeqCircledNumbers")
            Assert.Contains(Strings.msgCircleSeqNumFailed, Assert.Single(a.Texts))
        End Using
        e.Form.prgsForm.Close()
        ' The full dump, picture file names included, is unchanged, so the failure stops the
        ' routine before anything is redrawn.
        Assert.Equal(before, e.Doc.Dump())
    End Sub
End Class
