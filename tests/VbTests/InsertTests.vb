' Circled numbers at the caret, around a selection, in batches; the options, setup and
' insertion forms. The pictures' files are empty here (libgdiplus records no EMF), so sizes come
' from the code's own sizing.
Public Class InsertTests
    ''' <summary>
    ''' Each inline picture appears in Word's range text as Chr(1), so the expected strings mark
    ''' every picture with it.
    ''' </summary>
    Private Shared ReadOnly Pic As String = Chr(1)

    ''' <summary>
    ''' Returns every inline shape of the main text story, in document order.
    ''' </summary>
    Private Shared Function Shapes(e As Engine) As Word.InlineShape()
        Return e.Doc.Content.InlineShapes.Cast(Of Word.InlineShape)().ToArray()
    End Function

    ' Runs act on the modal CircledNumberForm that open shows, as its user would.
    Private Shared Sub OnSetupForm(act As Action(Of Form), open As Action)
        ' open blocks inside ShowDialog, so a timer polls every 200 ms. Its ticks run on the same
        ' thread within the modal message loop.
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               Dim f = Application.OpenForms.OfType(Of CircledNumberForm)().FirstOrDefault()
                               ' Ticks before the form is shown modally are ignored. Stopping the
                               ' timer before act runs means act is called only once, even if it
                               ' pumps messages.
                               If f Is Nothing OrElse Not f.Modal Then Return
                               t.Stop()
                               act(f)
                           End Sub
        t.Start()
        open()
        t.Dispose()
    End Sub

    Private Shared Function Ctl(Of T)(f As Form, name As String) As T
        ' Reads a private field by name. If the field is renamed, GetField returns Nothing and
        ' GetValue throws.
        Return CType(f.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), T)
    End Function

    <Fact>
    Public Sub CaretTwiceInsertsTwoPicturesOfTheComputedWidthAndCountsOn()
        ' The caret sits after "a" at position 1. Each insertion goes at the caret and moves it
        ' past the picture, so after two insertions it is at 3.
        Dim e As New Engine("abc", "def")
        e.Caret(1)
        e.Form.AddinInsertCircledNum()
        e.Form.AddinInsertCircledNum()
        Assert.Equal("a" + Pic + Pic + "bc" + vbCr + "def" + vbCr, e.Doc.Content.Text)
        ' Default body size 五号 (10.5 pt): 0.4 cm × 10.5 / 12 = 0.35 cm.
        Assert.All(Shapes(e), Sub(s) Assert.Equal(e.App.CentimetersToPoints(0.35), s.Width, 3))
        Assert.Equal(3, e.App.Selection.Start)
        ' num starts at 1 and each caret insertion counts it on, so two insertions leave 3.
        ' Wrapping a selection, in the test below, leaves it at 1.
        Assert.Equal(3D, e.Form.CircleNum.num)
    End Sub

    <Fact>
    Public Sub InsideANoteTheFootnoteSizeSetsTheWidth()
        Dim e As New Engine("abc")
        ' The footnote reference goes at position 3, after "abc". The selection is then collapsed
        ' to the end of the note's text, so the picture lands inside the note.
        Dim note = e.Doc.Footnotes.Add(e.Doc.Range(3, 3))
        note.Range.Text = "note"
        Dim r = note.Range.Duplicate
        r.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
        r.Select()
        e.Form.AddinInsertCircledNum()
        ' Footnote size 小五 (9 pt): 0.4 cm × 9 / 12 = 0.3 cm.
        Assert.Equal("note" + Pic, note.Range.Text)
        Assert.Equal(e.App.CentimetersToPoints(0.3), note.Range.InlineShapes(1).Width, 3)
    End Sub

    <Fact>
    Public Sub SuperscriptIsHalfAsWideOnACanvasTwiceAsTall()
        Dim e As New Engine("abc")
        e.Form.GetCurTS().thesisFootNotes.fontSizeNormal = "12"
        ' With superscript at 12 pt, the full width of 0.4 cm × 12 / 12 = 0.4 cm is halved.
        e.Form.CircleNum.superScript = True
        e.Caret(1)
        e.Form.AddinInsertCircledNum()
        Dim pic = Shapes(e).Single()
        ' 0.2 cm at 12 pt.
        Assert.Equal(e.App.CentimetersToPoints(0.2), pic.Width, 3)
        Assert.Equal(2 * pic.Width, pic.Height, 3)
    End Sub

    <Fact>
    Public Sub SeqFieldGoesBeforeThePicture()
        Dim e As New Engine("abc")
        e.Form.CircleNum.seqField = True
        e.Caret(1)
        e.Form.AddinInsertCircledNum()
        Dim text = e.Doc.Content.Text
        ' Chr(19) and Chr(21) are Word's field start and end marks. Two of each show a field whose
        ' code opens with a SEQ CirNum field, all placed before the picture.
        Assert.StartsWith("a" + Chr(19) + Chr(19) + " SEQ CirNum", text)
        Assert.EndsWith(Chr(21) + Chr(21) + Pic + "bc" + vbCr, text)
        ' The text ends with "bc" and the paragraph mark, so length minus 3 puts the caret right
        ' after the picture.
        Assert.Equal(text.Length - 3, e.App.Selection.Start)
    End Sub

    <Fact>
    Public Sub AboveTwentyUnlicensedGivesItsMessageAndChangesNothing()
        Dim e As New Engine("abc")
        ' An unlicensed number above 20 is refused. The single OK answer closes the message, and
        ' both the document and num stay unchanged.
        e.Form.CircleNum.num = 21
        e.Caret(1)
        Using answerer As New DialogAnswerer(DialogResult.OK)
            e.Form.AddinInsertCircledNum()
            Assert.Equal(1, answerer.Texts.Count)
            Assert.Contains(NumberInCircle.My.Resources.TadStrings.msgLargerThenTenActiveAfterRegistered, answerer.Texts(0))
        End Using
        Assert.Equal("abc" + vbCr, e.Doc.Content.Text)
        Assert.Equal(21D, e.Form.CircleNum.num)
    End Sub

    <Fact>
    Public Sub SelectionInOneParagraphIsWrappedInACircle()
        Dim e As New Engine("abc", "def")
        ' Range(1,3) selects "bc" inside the first paragraph. It becomes an EQ \o\ac field that
        ' overlays the picture on the text, and num is not counted on.
        e.Doc.Range(1, 3).Select()
        e.Form.AddinInsertCircledNum()
        Assert.Contains("eq \o\ac(" + Pic + ",bc)", e.Doc.Content.Text)
        Assert.Single(Shapes(e))
        Assert.Equal(1D, e.Form.CircleNum.num)
    End Sub

    <Fact>
    Public Sub ThreeSelectedParagraphsGetANumberEach()
        Dim e As New Engine("abc", "def", "ghi")
        ' Positions 1 to 10 start inside "abc" and end inside "ghi". Each of the three paragraphs
        ' still gets a picture and a tab at its start.
        e.Doc.Range(1, 10).Select()
        Using answerer As New DialogAnswerer(DialogResult.OK)
            e.Form.AddinInsertCircledNum()
            Assert.Contains(NumberInCircle.My.Resources.TadStrings.msgBatInsCircledNumbersComplete, answerer.Texts.Single())
        End Using
        Assert.Equal(Pic + vbTab + "abc" + vbCr + Pic + vbTab + "def" + vbCr + Pic + vbTab + "ghi" + vbCr, e.Doc.Content.Text)
        ' The batch's progress window is closed by the time the run returns.
        Assert.Empty(Application.OpenForms.OfType(Of ProgressForm)())
    End Sub

    <Fact>
    Public Sub SelectedTableCellsGetANumberEach()
        ' A cell ends in CR plus Chr(7), and a row ends with one more of these. The text therefore
        ' builds a one-row, two-cell table followed by the paragraph "c".
        Dim cellEnd = vbCr + Chr(7)
        Dim e As New Engine("a" + cellEnd + "b" + cellEnd + cellEnd + "c")
        ' Range(0,4) covers both cells. Each cell gets a picture at its start, but without the tab
        ' that paragraphs get.
        e.Doc.Range(0, 4).Select()
        Using answerer As New DialogAnswerer(DialogResult.OK)
            e.Form.AddinInsertCircledNum()
            Assert.Contains(NumberInCircle.My.Resources.TadStrings.msgBatInsCircledNumbersComplete, answerer.Texts.Single())
        End Using
        Assert.Equal(Pic + "a" + cellEnd + Pic + "b" + cellEnd + cellEnd + "c" + vbCr, e.Doc.Content.Text)
    End Sub

    <Fact>
    Public Sub OptionsFormOneAtATimeWritesIntoCircleNumAndDefaultResets()
        Dim e As New Engine("abc")
        ' The options form is modeless. A second open shows the already-opened message instead of
        ' a second form.
        e.Form.AddinCircledNumOptions()
        Dim f = e.Form.cnoForm
        Using answerer As New DialogAnswerer(DialogResult.OK)
            e.Form.AddinCircledNumOptions()
            Assert.Contains(NumberInCircle.My.Resources.TadStrings.msgCircledNumInsFormAlreadyOpened, answerer.Texts.Single())
        End Using
        ' Editing the open form's controls writes straight into CircleNum.
        f.nudNumber.Value = 7
        f.chkSeqField.Checked = True
        Assert.Equal(7D, e.Form.CircleNum.num)
        Assert.True(e.Form.CircleNum.seqField)
        ' An insertion from the ribbon moves the open form's number on.
        e.Caret(1)
        e.Form.AddinInsertCircledNum()
        Assert.Equal(8D, f.nudNumber.Value)
        ' Default puts num back to 1 and turns seqField off. Closing the form clears cnoForm.
        f.btnDefault.PerformClick()
        Assert.Equal(1D, e.Form.CircleNum.num)
        Assert.False(e.Form.CircleNum.seqField)
        f.Close()
        Assert.Null(e.Form.cnoForm)
    End Sub

    <Fact>
    Public Sub SetupFormOkStoresTheLookAndCancelLeavesIt()
        Dim e As New Engine("abc")
        ' look is the live thesisFootNotes object, so it shows what OK writes without being read
        ' again.
        Dim look = e.Form.GetCurTS().thesisFootNotes
        OnSetupForm(Sub(f)
                        Ctl(Of ComboBox)(f, "cboFontSizeNormal").Text = "小四(12)"
                        Ctl(Of CheckBox)(f, "chkLongCircle").Checked = True
                        ' AcceptButton is OK: its handler stores the fields and closes the dialog,
                        ' which returns control to open.
                        f.AcceptButton.PerformClick()
                    End Sub, AddressOf e.Form.AddinShowSetupForm)
        Assert.Equal("小四(12)", look.fontSizeNormal)
        Assert.True(look.longCircle)
        ' Cancel closes without writing, so the earlier size 小四(12) stays.
        OnSetupForm(Sub(f)
                        Ctl(Of ComboBox)(f, "cboFontSizeNormal").Text = "小五(9)"
                        f.CancelButton.PerformClick()
                    End Sub, AddressOf e.Form.AddinShowSetupForm)
        Assert.Equal("小四(12)", look.fontSizeNormal)
    End Sub

    <Fact>
    Public Sub PanelInsertsAtTheCaretCountsOnAndOkStoresCircleNum()
        Dim e As New Engine("abc")
        e.Caret(1)
        ' The insertion panel is modeless, so the test drives its controls directly after opening
        ' it.
        e.Form.AddinCircledNumIns()
        Dim p = e.Form.cniForm
        p.nudNumber.Value = 5
        p.btnInsertCircledNum.PerformClick()
        Assert.Equal("a" + Pic + "bc" + vbCr, e.Doc.Content.Text)
        ' Inserting from the panel counts its spinner on, from 5 to 6.
        Assert.Equal(6D, p.nudNumber.Value)
        p.btnOK.PerformClick()
        Assert.Null(e.Form.cniForm)
        ' A fresh MainForm on the same settings folder reads back 6, showing that the panel's OK
        ' saved CircleNum with the settings.
        Dim reread As New MainForm(AppDomain.CurrentDomain.BaseDirectory, e.MruDir, False, e.App, Nothing)
        Assert.Equal(6D, reread.CircleNum.num)
    End Sub

    <Fact>
    Public Sub PanelAutoIncrementStopsAt999()
        Dim e As New Engine("abc")
        e.Caret(1)
        e.Form.AddinCircledNumIns()
        Dim p = e.Form.cniForm
        p.nudNumber.Value = 999
        ' Unlicensed, note number 999 is refused with its message; auto-increment runs all the same
        ' and stays at the top.
        Using answerer As New DialogAnswerer(DialogResult.OK)
            p.btnInsertFootnote.PerformClick()
            Assert.Single(answerer.Texts)
        End Using
        Assert.Equal(999D, p.nudNumber.Value)
        ' The panel is modeless, so it is closed here; the test did not press its OK button.
        p.Close()
    End Sub
End Class
