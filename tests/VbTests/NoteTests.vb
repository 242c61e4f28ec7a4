Imports System.Text.RegularExpressions
Imports Strings = NumberInCircle.My.Resources.TadStrings

' The document as the stand-in prints it, each picture shown as [pic]: fields {code|result}, note
' references [fn n] / [en n] with the number Word gives the note, then the notes.
Friend Module NoteText
    Function Shape(doc As Word.Document) As String
        Return Regex.Replace(doc.Dump(), "\[pic [^\]]*\]", "[pic]")
    End Function

    ' The pictures' files; each drawing gets a new one.
    Function Pics(doc As Word.Document) As String()
        Return Regex.Matches(doc.Dump(), "\[pic (\S+)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToArray()
    End Function

    Function WithPlainFootnotes(endnotes As Boolean) As Engine
        Dim e As New Engine("abc", "def", "ghi")
        For Each c In {"a", "d", "g"}
            Dim p = e.Doc.Content.Text.IndexOf(c) + 1
            If endnotes Then e.Doc.Endnotes.Add(e.Doc.Range(p, p)) Else e.Doc.Footnotes.Add(e.Doc.Range(p, p))
        Next
        Return e
    End Function
End Module

Public Class NoteTests
    ' After an insert the caret stands in the new note's text, before its paragraph mark, and that
    ' paragraph is the one centred on the baseline.
    Private Shared Sub CaretIsInCentredNote(e As Engine, note As Word.Range)
        Assert.True(e.App.Selection.Range.InRange(note))
        Assert.Equal(Word.WdBaselineAlignment.wdBaselineAlignCenter, note.ParagraphFormat.BaseLineAlignment)
    End Sub

    ' The second footnote is asked for from inside the first one's text, where the first
    ' insertion leaves the caret, so it goes behind the first reference; typing goes into it.
    <Fact>
    Public Sub InsertFootNoteTwiceGivesTwoCircledFootnotes()
        Dim e As New Engine("abc", "def")
        e.Caret(1)
        e.Form.AddinInsertFootNote()
        CaretIsInCentredNote(e, e.Doc.Footnotes(1).Range)
        e.Form.AddinInsertFootNote()
        CaretIsInCentredNote(e, e.Doc.Footnotes(2).Range)
        e.App.Selection.Range.InsertAfter("x")
        Assert.Equal("a{[fn 1]}[pic]{[fn 2]}[pic]bc" & vbLf & "def" & vbLf & "Footnotes:" & vbLf & "1. {[fn 1]}[pic] " & vbLf & "2. {[fn 2]}[pic] x" & vbLf, Shape(e.Doc))
        Assert.Equal(3, e.Form.CircleNum.num)
    End Sub

    ' The second endnote comes before the first.
    <Fact>
    Public Sub InsertEndNoteTwiceGivesTwoCircledEndnotes()
        Dim e As New Engine("abc", "def")
        e.Caret(5)
        e.Form.AddinInsertEndNote()
        CaretIsInCentredNote(e, e.Doc.Endnotes(1).Range)
        e.Caret(1)
        e.Form.AddinInsertEndNote()
        CaretIsInCentredNote(e, e.Doc.Endnotes(1).Range)
        e.App.Selection.Range.InsertAfter("x")
        Assert.Equal("a{[en 1]}[pic]bc" & vbLf & "d{[en 2]}[pic]ef" & vbLf & "Endnotes:" & vbLf & "1. {[en 1]}[pic] x" & vbLf & "2. {[en 2]}[pic] " & vbLf, Shape(e.Doc))
    End Sub

    <Fact>
    Public Sub FootnoteAskedForInEndnoteTextIsRefused()
        Dim e = WithPlainFootnotes(True)
        e.Doc.Endnotes(1).Range.Select()
        Dim before = Shape(e.Doc)
        Using a As New DialogAnswerer(DialogResult.OK)
            e.Form.AddinInsertFootNote()
            Assert.Contains(Strings.msgAddFootNoteInWrongPlace, Assert.Single(a.Texts))
        End Using
        Assert.Equal(before, Shape(e.Doc))
    End Sub

    <Fact>
    Public Sub EndnoteNumberElevenUnlicensedIsRefused()
        Dim e As New Engine("abc")
        e.Form.CircleNum.num = 11
        e.Caret(1)
        Using a As New DialogAnswerer(DialogResult.OK)
            e.Form.AddinInsertEndNote()
            Assert.Contains(Strings.msgLargerThenTenEntActiveAfterRegistered, Assert.Single(a.Texts))
        End Using
        Assert.Equal("abc" & vbLf, Shape(e.Doc))
    End Sub

    ' The routine behind the licence gate, on three plain footnotes.
    <Fact>
    Public Sub CircleFootnotesCirclesEveryFootnoteNumber()
        Dim e = WithPlainFootnotes(False)
        e.Call("CircleFootnotes")
        e.Form.prgsForm.Close()
        Assert.Equal("a{[fn 1]}[pic]bc" & vbLf & "d{[fn 2]}[pic]ef" & vbLf & "g{[fn 3]}[pic]hi" & vbLf & "Footnotes:" & vbLf &
                     "1. {[fn 1]}[pic] " & vbLf & "2. {[fn 2]}[pic] " & vbLf & "3. {[fn 3]}[pic] " & vbLf, Shape(e.Doc))
    End Sub

    ' Circle endnotes, with one endnote already circled: it keeps its drawings.
    <Fact>
    Public Sub CircleEndnotesCirclesThePlainEndnoteNumbers()
        Dim e As New Engine("abc", "def")
        e.Doc.Endnotes.Add(e.Doc.Range(1, 1))
        e.Caret(e.Doc.Content.Text.IndexOf("d") + 1)
        e.Form.AddinInsertEndNote()
        Dim circled = Pics(e.Doc)
        e.Call("CircleEndnotes")
        e.Form.prgsForm.Close()
        Assert.Equal("a{[en 1]}[pic]bc" & vbLf & "d{[en 2]}[pic]ef" & vbLf & "Endnotes:" & vbLf & "1. {[en 1]}[pic] " & vbLf & "2. {[en 2]}[pic] " & vbLf, Shape(e.Doc))
        Assert.Equal({circled(0), circled(1)}, {Pics(e.Doc)(1), Pics(e.Doc)(3)})
    End Sub

    ' No endnotes: no progress form, which the callers take for the "no endnote" prompt.
    <Fact>
    Public Sub CircleEndnotesWithoutEndnotesDoesNothing()
        Dim e = WithPlainFootnotes(False)
        Dim before = Shape(e.Doc)
        e.Call("CircleEndnotes")
        Assert.Null(e.Form.prgsForm)
        Assert.Equal(before, Shape(e.Doc))
    End Sub

    <Fact>
    Public Sub CircleFootnotesUnlicensedShowsItsMessage()
        Dim e = WithPlainFootnotes(False)
        Dim before = Shape(e.Doc)
        Using a As New DialogAnswerer(DialogResult.OK)
            e.Form.AddinCircleFootnotes()
            Assert.Contains(Strings.msgFunctionActiveAfterRegistered, Assert.Single(a.Texts))
        End Using
        Assert.Equal(before, Shape(e.Doc))
    End Sub

    <Fact>
    Public Sub ToggleFieldCodesFlipsTheView()
        Dim e As New Engine("abc")
        e.Form.AddinToggleFieldCodes()
        Assert.True(e.Doc.ActiveWindow.View.ShowFieldCodes)
        e.Form.AddinToggleFieldCodes()
        Assert.False(e.Doc.ActiveWindow.View.ShowFieldCodes)
    End Sub

    ' A selection from the first note's text to the end of the second's deletes both notes with
    ' their circled marks; the third becomes note 1.
    <Fact>
    Public Sub NoteDelRemovesTheSelectedNotesWithTheirCircledMarks()
        For Each endnotes In {False, True}
            Dim e As New Engine("Alpha", "Beta", "Gamma")
            For Each w In {"Alpha", "Beta", "Gamma"}
                e.Caret(e.Doc.Content.Text.IndexOf(w) + w.Length)
                If endnotes Then e.Form.AddinInsertEndNote() Else e.Form.AddinInsertFootNote()
            Next
            Dim sel = If(endnotes, e.Doc.Endnotes(1).Range, e.Doc.Footnotes(1).Range)
            sel.End = If(endnotes, e.Doc.Endnotes(2).Range, e.Doc.Footnotes(2).Range).End
            sel.Select()
            e.Form.AddinNoteDel()
            Dim k = If(endnotes, "en", "fn")
            Assert.Equal("Alpha" & vbLf & "Beta" & vbLf & "Gamma{[" & k & " 1]}[pic]" & vbLf & If(endnotes, "Endnotes:", "Footnotes:") & vbLf & "1. {[" & k & " 1]}[pic] " & vbLf, Shape(e.Doc))
        Next
    End Sub

    ' From the circled reference's picture to the note and back before that picture.
    <Fact>
    Public Sub NoteJumpGoesToTheNoteAndBack()
        Dim e As New Engine("abc", "def")
        e.Caret(1)
        e.Form.AddinInsertFootNote()
        e.Caret(e.Doc.Content.Text.IndexOf("d") + 1)
        e.Form.AddinInsertFootNote()
        Dim pic = e.Doc.Footnotes(2).Reference.End + 1
        e.Caret(pic)
        e.Form.AddinNoteJump()
        Assert.True(e.App.Selection.Range.InRange(e.Doc.Footnotes(2).Range.Paragraphs(1).Range))
        e.Form.AddinNoteJump()
        Assert.Equal(Word.WdStoryType.wdMainTextStory, e.App.Selection.StoryType)
        Assert.Equal(pic, e.App.Selection.Start)
    End Sub
End Class
