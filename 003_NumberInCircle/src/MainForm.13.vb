' Keeps circled numbers in step with the numbers Word now gives to sequence fields, footnotes,
' endnotes and cross-references to notes. A circled number is a field whose code wraps the
' numbered item, followed by a drawing from InsertCircledNum. Each renumbering puts a new drawing
' right after the field. In Word mode it then deletes the character after that drawing, which is
' the old drawing or a placeholder space. Note marks take their number from GetNoteNum, while
' NOTEREF and SEQ fields use the updated result of the inner field, found through
' GetRng4CircledNumbersCr. The Go dispatchers choose whole-document or selection routines by
' rngType4Sorting, and a selection-limited cross-reference pass reads spans stored by the matching
' note pass, so that note pass must run first.
Imports System
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Returns True when rng lies in a field. In Word mode rng is collapsed and then moved onto the
    ''' match, so callers pass a Duplicate. The test searches backward for a field ("^d") from the
    ''' start of rng, stopping at the document start, and the original range must lie wholly inside
    ''' the match.
    ''' </summary>
    Private Function IsRngInFieldCode(ByVal rng As Word.Range) As Boolean
        If wpsVersion Then
            '// die Logik im !wpsVersion Teil funktioniert beim wps-Tool nicht richtig
            '// Sobald der gesamte Inhalt in eine Feldfunktion integriert ist, wird immer gleich ein ganzer Absatz ausgewählt

            If (rng.Fields.Count <> 0) Then
                Return True
            End If
        Else
            ' origRng keeps the caller's span, because rng is collapsed and then becomes the
            ' match.
            Dim origRng As Word.Range = rng.Duplicate
            Dim fieldRng As Word.Range

            rng.Collapse(Word.WdCollapseDirection.wdCollapseStart)
            With rng.Find
                .ClearFormatting()
                .Text = "^d"

                .Forward = False
                .Wrap = Word.WdFindWrap.wdFindStop
                ' Execute moves rng onto the match. When no field lies before the start, the
                ' function falls through to Return False.
                If (.Execute()) Then
                    fieldRng = rng.Duplicate
                    If (origRng.InRange(fieldRng)) Then
                        Return True
                    End If
                End If
            End With
        End If

        Return False
    End Function

    ''' <summary>
    ''' WPS form: rng must hold exactly two fields, and the first one in start order is taken as the
    ''' wrapper. Its code is widened by one character at each end, and GetNum4CircledNumbersCr then
    ''' expects both fields inside that span.
    ''' </summary>
    Private Function GetRng4CircledNumbersCrWPS(ByVal rng As Word.Range) As Word.Range
        Dim fld As Word.Field
        Dim fldRng As Word.Range
        ' Any other count gives Nothing, for example 1 for a cross-reference not yet wrapped.
        ' Callers treat Nothing as "wrap it first" or, for SEQ fields, as an error.
        If (rng.Fields.Count <> 2) Then Return Nothing

        fld = rng.Fields.Item(1)
        fldRng = fld.Code
        fldRng.MoveStart(Word.WdUnits.wdCharacter, -1)
        fldRng.MoveEnd(Word.WdUnits.wdCharacter, 1)

        Return fldRng
    End Function

    ''' <summary>
    ''' Word form: the first backward field search from the start of rng gives the inner match. The
    ''' search is repeated from that match's start, and the second (outer) match is returned if it
    ''' holds the whole original range. Example: for a NOTEREF inside a circle field, the first
    ''' search lands on the NOTEREF field and the second on the circle field.
    ''' </summary>
    Private Function GetRng4CircledNumbersCrWord(ByVal rng As Word.Range) As Word.Range
        Dim innerFound As Boolean, outerFound As Boolean

        Dim origRng As Word.Range = rng.Duplicate
        Dim fieldRng As Word.Range

        rng.Collapse(Word.WdCollapseDirection.wdCollapseStart)
        With rng.Find
            .ClearFormatting()
            .Text = "^d"
            .Forward = False
            .Wrap = Word.WdFindWrap.wdFindStop
            innerFound = .Execute
            If (innerFound) Then
                ' Collapsing to the start of the inner match makes the second Execute look further
                ' back instead of finding the same field again.
                rng.Collapse(Word.WdCollapseDirection.wdCollapseStart)
            End If
            ' This runs even when the inner search failed. Its result is then ignored, because
            ' both flags must be True.
            outerFound = .Execute()
            If (innerFound) Then
                If (outerFound) Then
                    fieldRng = rng.Duplicate
                    If (origRng.InRange(fieldRng)) Then
                        Return fieldRng
                    End If
                End If
            End If
        End With
        Return Nothing
    End Function

    ''' <summary>
    ''' Both forms give Nothing when rng is not inside a circle. The Word form moves rng, so callers
    ''' hand over a Duplicate.
    ''' </summary>
    Private Function GetRng4CircledNumbersCr(ByVal rng As Word.Range) As Word.Range
        If (wpsVersion) Then
            Return GetRng4CircledNumbersCrWPS(rng)
        Else
            Return GetRng4CircledNumbersCrWord(rng)
        End If
    End Function

    ''' <summary>
    ''' Returns 0 when rng is Nothing, does not hold exactly two fields, or its inner result is not
    ''' an integer below 1000. Example: a result of "12" gives 12, while "1000" or "iv" gives 0.
    ''' Negative results pass this test, so callers also check num &gt; 0.
    ''' </summary>
    Private Function GetNum4CircledNumbersCr(ByVal rng As Word.Range) As Integer
        Dim num As Integer, result As Integer
        Dim fld As Word.Field

        If (IsNothing(rng)) Then
            Return 0
        End If

        num = rng.Fields.Count
        If (num <> 2) Then
            Return 0
        End If

        ' The second field in start order is the inner one. Update refreshes its result to the
        ' current note or sequence number before the text is parsed.
        fld = rng.Fields.Item(2)
        fld.Update()
        If (Integer.TryParse(fld.Result.Text, result) AndAlso result < 1000) Then
            Return result
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Walks each match of the SEQ code text for CircleNum.seqName in the main text and redraws its
    ''' circle with the updated number. The first match not inside a circle shows a message with the
    ''' Word or WPS prompt and ends the walk; matches already redrawn stay changed. Progress
    ''' advances once per match.
    ''' </summary>
    Friend Sub SortSeqCircledNumbersGo()
        Dim errConstStr As String, promptStr As String
        Dim doc As Word.Document, rng As Word.Range, foundRng As Word.Range, circleRng As Word.Range
        Dim num As Integer

        doc = wdObj.ActiveDocument
        rng = doc.Content

        With rng.Find
            .ClearFormatting()
            .Text = "SEQ " + CircleNum.seqName

            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop

            While .Execute()
                foundRng = rng.Duplicate
                ' Collapsing rng to the match end lets the next Execute go on after it, while
                ' foundRng keeps the match for the work below.
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                circleRng = GetRng4CircledNumbersCr(foundRng)
                If (IsNothing(circleRng)) Then
                    errConstStr = My.Resources.TadStrings.msgCircleSeqNumFailed

                    promptStr = IIf(wpsVersion, My.Resources.TadStrings.msgPromptWPS, My.Resources.TadStrings.msgPromptWord)
                    TadShowMsg(errConstStr, promptStr, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
                    Exit While
                End If

                num = GetNum4CircledNumbersCr(circleRng)
                ' Collapsed to its end, circleRng marks the spot right after the circle field,
                ' which is before the old drawing.
                circleRng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                ' A number of 0 skips the redraw, but the match still counts for progress.
                If (num > 0) Then
                    InsertCircledNum(num, False, circleRng)
                    ' As in the Cr routines, the old drawing after the new one goes (WPS deletes it first).
                    If (Not wpsVersion) Then
                        circleRng.MoveStart(Word.WdUnits.wdCharacter, 1)
                        circleRng.Delete()
                    End If
                End If

                prgsForm.IncrePrgs()
            End While
        End With
    End Sub

    ''' <summary>
    ''' Makes two passes, first over the main text (doc.Content) and then over the whole endnote
    ''' story. Each pass circles every cross-reference to an endnote with its current number.
    ''' Main-text references get the normal look and references inside endnotes get the note look.
    ''' Reading Endnotes.Item(1) requires the document to hold an endnote.
    ''' </summary>
    Private Sub SortEntCircledNumbersCr4AllGo()
        Dim doc As Word.Document, rng As Word.Range, circleRng As Word.Range, foundRng As Word.Range
        Dim fld As Word.Field, fldRng As Word.Range
        Dim num As Integer

        doc = wdObj.ActiveDocument
        rng = doc.Content

        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"

            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop

            While .Execute()
                foundRng = rng.Duplicate
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                ' NOTEREF fields whose bookmark holds no endnote, or whose bookmark is missing,
                ' are passed over; rng has already moved on.
                If (Not IsRngInEndnoteCr(foundRng)) Then Continue While

                circleRng = GetRng4CircledNumbersCr(foundRng.Duplicate)
                ' A plain cross-reference is first wrapped in new field braces, and a space goes
                ' one character past the wrapper's code. Trace for a code range [a,b): MoveEnd
                ' gives [a,b+1), InsertAfter adds the space and widens the range to [a,b+2), and
                ' MoveEnd -1 returns it to [a,b+1). Collapsing to the end therefore puts the new
                ' drawing just before the space, which the delete below removes.
                If (IsNothing(circleRng)) Then
                    fldRng = GetFieldRng4mInnerRng(foundRng.Duplicate)

                    fld = AddFieldBraces4Rng(fldRng)
                    circleRng = fld.Code

                    circleRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                    circleRng.InsertAfter(" ")
                    circleRng.MoveEnd(Word.WdUnits.wdCharacter, -1)
                End If

                num = GetNum4CircledNumbersCr(circleRng)
                circleRng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                ' Only 1 to 999 are drawn; any other value leaves the field as it is now.
                If (num <= 0 OrElse num >= 1000) Then Continue While

                InsertCircledNum(num, False, circleRng)
                ' In Word mode this drops the character after the new drawing: the old drawing, or
                ' the placeholder space.
                If (Not wpsVersion) Then
                    circleRng.MoveStart(Word.WdUnits.wdCharacter, 1)
                    circleRng.Delete()
                End If

            End While
        End With

        ' WholeStory widens the first endnote's range to the entire endnote story, so one search
        ' covers the text of every endnote.
        rng = doc.Endnotes.Item(1).Range
        rng.WholeStory()
        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"

            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop

            While .Execute()
                foundRng = rng.Duplicate
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If (Not IsRngInEndnoteCr(foundRng)) Then Continue While

                circleRng = GetRng4CircledNumbersCr(foundRng.Duplicate)
                If (IsNothing(circleRng)) Then
                    fldRng = GetFieldRng4mInnerRng(foundRng.Duplicate)

                    fld = AddFieldBraces4Rng(fldRng)
                    circleRng = fld.Code

                    circleRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                    circleRng.InsertAfter(" ")
                    circleRng.MoveEnd(Word.WdUnits.wdCharacter, -1)
                End If

                num = GetNum4CircledNumbersCr(circleRng)
                circleRng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                If (num <= 0 OrElse num >= 1000) Then Continue While

                ' True gives cross-references inside endnote text the note look.
                InsertCircledNum(num, True, circleRng)
                If (Not wpsVersion) Then
                    circleRng.MoveStart(Word.WdUnits.wdCharacter, 1)
                    circleRng.Delete()
                End If

            End While
        End With
    End Sub

    ''' <summary>
    ''' Same two passes as the endnote routine, but for cross-references to footnotes: the main
    ''' text, then the whole footnote story. The second pass needs at least one footnote.
    ''' </summary>
    Private Sub SortFntCircledNumbersCr4AllGo()
        Dim doc As Word.Document, rng As Word.Range, circleRng As Word.Range, foundRng As Word.Range
        Dim fld As Word.Field, fldRng As Word.Range
        Dim num As Integer

        doc = wdObj.ActiveDocument
        rng = doc.Content

        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"

            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop

            While .Execute()
                foundRng = rng.Duplicate
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If (Not IsRngInFootnoteCr(foundRng)) Then Continue While

                circleRng = GetRng4CircledNumbersCr(foundRng.Duplicate)
                If (IsNothing(circleRng)) Then
                    fldRng = GetFieldRng4mInnerRng(foundRng.Duplicate)

                    fld = AddFieldBraces4Rng(fldRng)
                    circleRng = fld.Code

                    circleRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                    circleRng.InsertAfter(" ")
                    circleRng.MoveEnd(Word.WdUnits.wdCharacter, -1)
                End If

                num = GetNum4CircledNumbersCr(circleRng)
                circleRng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                If (num <= 0 OrElse num >= 1000) Then Continue While

                InsertCircledNum(num, False, circleRng)
                If (Not wpsVersion) Then
                    circleRng.MoveStart(Word.WdUnits.wdCharacter, 1)
                    circleRng.Delete()
                End If

            End While
        End With

        rng = doc.Footnotes.Item(1).Range
        rng.WholeStory()

        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"

            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop

            While .Execute()
                foundRng = rng.Duplicate
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If (Not IsRngInFootnoteCr(foundRng)) Then Continue While

                circleRng = GetRng4CircledNumbersCr(foundRng.Duplicate)
                If (IsNothing(circleRng)) Then
                    fldRng = GetFieldRng4mInnerRng(foundRng.Duplicate)

                    fld = AddFieldBraces4Rng(fldRng)
                    circleRng = fld.Code

                    circleRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                    circleRng.InsertAfter(" ")
                    circleRng.MoveEnd(Word.WdUnits.wdCharacter, -1)
                End If

                num = GetNum4CircledNumbersCr(circleRng)
                circleRng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                If (num <= 0 OrElse num >= 1000) Then Continue While

                InsertCircledNum(num, True, circleRng)
                If (Not wpsVersion) Then
                    circleRng.MoveStart(Word.WdUnits.wdCharacter, 1)
                    circleRng.Delete()
                End If

            End While
        End With
    End Sub

    ''' <summary>
    ''' The range of the bookmark that the NOTEREF field holding rng points to, or Nothing. rng is
    ''' not changed.
    ''' </summary>
    Private Function GetBmRng4mCrRng(ByVal rng As Word.Range) As Word.Range
        Dim fldRng As Word.Range = GetFieldRng4mInnerRng(rng.Duplicate)
        Dim codeRng As Word.Range = Nothing
        If IsNothing(fldRng) Then Return Nothing
        ' Fields come in the order of their beginnings, so the last one whose code holds rng is the
        ' NOTEREF field itself, not a circle field wrapped around it.
        For Each fld As Word.Field In fldRng.Fields
            If rng.InRange(fld.Code) Then codeRng = fld.Code
        Next
        If IsNothing(codeRng) Then Return Nothing
        ' GetBmName4mCrField reads the bookmark name from the NOTEREF code text. An empty name,
        ' like a name the document lacks, gives Nothing.
        Dim bmName As String = GetBmName4mCrField(codeRng.Text)
        If bmName = "" Then Return Nothing
        With wdObj.ActiveDocument
            If Not .Bookmarks.Exists(bmName) Then Return Nothing
            Return .Bookmarks.Item(bmName).Range
        End With
    End Function

    ''' <summary>
    ''' True when rng lies in a cross-reference (NOTEREF field) to an endnote number. Whether the
    ''' cross-reference is already wrapped in a circle field is left to GetRng4CircledNumbersCr.
    ''' </summary>
    Private Function IsRngInEndnoteCr(ByVal rng As Word.Range) As Boolean
        Dim bmRng As Word.Range = GetBmRng4mCrRng(rng)
        If IsNothing(bmRng) Then Return False
        ' The reference counts as one to an endnote when the bookmark's range holds at least one
        ' endnote.
        Return bmRng.Endnotes.Count <> 0
    End Function

    ''' <summary>
    ''' Footnote counterpart of IsRngInEndnoteCr. It is also False when no field, no matching code
    ''' or no bookmark is found.
    ''' </summary>
    Private Function IsRngInFootnoteCr(ByVal rng As Word.Range) As Boolean
        Dim bmRng As Word.Range = GetBmRng4mCrRng(rng)
        If IsNothing(bmRng) Then Return False
        Return bmRng.Footnotes.Count <> 0
    End Function

    ''' <summary>
    ''' The number Word shows for the note whose reference mark is refRng: the starting number plus
    ''' the notes up to it since the numbering last restarted (document, section or page).
    ''' </summary>
    Private Function GetNoteNum(ByVal refRng As Word.Range, ByVal isEndnote As Boolean) As Integer
        Dim doc As Word.Document = wdObj.ActiveDocument
        ' fromPos stays 0 under continuous numbering, so the count then runs from the document
        ' start.
        Dim numRule, startNum, fromPos As Integer
        If isEndnote Then
            numRule = doc.Content.EndnoteOptions.NumberingRule
            startNum = doc.Content.EndnoteOptions.StartingNumber
        Else
            numRule = doc.Content.FootnoteOptions.NumberingRule
            startNum = doc.Content.FootnoteOptions.StartingNumber
        End If
        If numRule = Word.WdNumberingRule.wdRestartSection Then
            fromPos = refRng.Sections.Item(1).Range.Start
        ElseIf numRule = Word.WdNumberingRule.wdRestartPage Then
            ' Page restart: GoTo the absolute page on which the reference ends, and count from the
            ' first position of that page.
            fromPos = doc.GoTo(Word.WdGoToItem.wdGoToPage, Word.WdGoToDirection.wdGoToAbsolute,
                               refRng.Information(Word.WdInformation.wdActiveEndPageNumber)).Start
        End If
        ' Example: starting number 1, restart per section, and the reference is the third endnote
        ' since its section began. Range(section start, reference end) then holds 3 endnotes,
        ' giving 1 - 1 + 3 = 3; with starting number 5 it gives 7. The note itself is counted
        ' because its reference ends at refRng.End.
        If isEndnote Then Return startNum - 1 + doc.Range(fromPos, refRng.End).Endnotes.Count
        Return startNum - 1 + doc.Range(fromPos, refRng.End).Footnotes.Count
    End Function

    ''' <summary>
    ''' The note's own number mark at the start of its text, or Nothing.
    ''' </summary>
    Private Function GetNoteMarkRng(ByVal noteRng As Word.Range, ByVal isEndnote As Boolean) As Word.Range
        ' Only the note's first paragraph is searched. "^e" and "^f" match endnote and footnote
        ' marks, and on success rng has become the match.
        Dim rng As Word.Range = noteRng.Paragraphs.Item(1).Range
        With rng.Find
            .ClearFormatting()
            .Text = IIf(isEndnote, "^e", "^f")
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            If .Execute() Then Return rng
        End With
        Return Nothing
    End Function

    ''' <summary>
    ''' Gives a note mark the circled number num, the way InsertFootNoteCircledNum and
    ''' InsertEndNoteCircledNum build it: the mark inside a field, the drawn number right after the
    ''' field, one character past the mark. A plain mark is wrapped first; on a circled one the old
    ''' drawing is replaced.
    ''' bNote picks the note-text look instead of the main-text one.
    ''' </summary>
    Private Sub CircleNoteMark(ByVal markRng As Word.Range, ByVal num As Integer, ByVal bNote As Boolean)
        Dim rng, picRng As Word.Range
        Dim fld As Word.Field = Nothing
        ' Only 1 to 999 can be drawn.
        If num <= 0 OrElse num >= 1000 Then Exit Sub
        ' Already circled: the mark lies in field code, and the old drawing is expected just past
        ' the new insertion point.
        If IsRngInFieldCode(markRng.Duplicate) Then
            rng = markRng.Duplicate
            rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
            ' rng ends one character past the mark's end, where the new drawing goes, and picRng
            ' covers the character after that spot.
            rng.Move(Word.WdUnits.wdCharacter, 1)
            picRng = rng.Duplicate
            picRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
            ' A wrapped mark without its drawing is not touched, so no text is deleted below.
            If picRng.InlineShapes.Count = 0 Then Exit Sub
        Else
            ' A plain mark is wrapped by AddFieldBraces4Rng, and the new field's code range
            ' becomes the anchor.
            fld = AddFieldBraces4Rng(markRng)
            rng = fld.Code
            ' As in the Cr routines: a space one character after the mark stands in for the old
            ' drawing, so both cases delete the character after the new one.
            rng.MoveEnd(Word.WdUnits.wdCharacter, 1)
            rng.InsertAfter(" ")
            rng.MoveEnd(Word.WdUnits.wdCharacter, -1)
            ' After collapsing, rng sits just before the placeholder space.
            rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
        End If
        InsertCircledNum(num, bNote, rng)
        If Not wpsVersion Then
            rng.MoveStart(Word.WdUnits.wdCharacter, 1)
            rng.Delete()
        End If
        ' Only a field made here gets its codes hidden, so an existing wrapper keeps the view it
        ' had.
        If Not IsNothing(fld) Then fld.ShowCodes = False
    End Sub

    ''' <summary>
    ''' Gives every circled endnote mark of the document, in the text and at the start of the
    ''' endnote, the number Word now shows for that endnote. Plain endnotes stay plain.
    ''' </summary>
    Private Sub SortEntCircledNumbers4AllGo()
        Dim doc As Word.Document = wdObj.ActiveDocument
        Dim rng As Word.Range
        Dim num As Integer
        For i As Integer = 1 To doc.Endnotes.Count
            ' The number is worked out before either mark changes, and both marks of an endnote
            ' get the same value.
            num = GetNoteNum(doc.Endnotes.Item(i).Reference, True)
            rng = doc.Endnotes.Item(i).Reference
            ' The IsRngInFieldCode test is what leaves plain marks alone, since CircleNoteMark
            ' would otherwise wrap them.
            If IsRngInFieldCode(rng.Duplicate) Then CircleNoteMark(rng, num, False)
            ' Progress moves twice per endnote, once per mark, even when a mark is skipped.
            prgsForm.IncrePrgs()
            ' GetNoteMarkRng gives Nothing when the note's first paragraph holds no mark, and that
            ' mark is then skipped.
            rng = GetNoteMarkRng(doc.Endnotes.Item(i).Range, True)
            If Not IsNothing(rng) AndAlso IsRngInFieldCode(rng.Duplicate) Then CircleNoteMark(rng, num, True)
            prgsForm.IncrePrgs()
        Next
    End Sub

    ''' <summary>
    ''' As SortEntCircledNumbers4AllGo for the endnotes of the selection (rngType4Sorting 2) or of
    ''' its first section (1). The spans are stored in rngNormal4CrSort and rngEnts4CrSort for the
    ''' Cr pass, as RemoveFntNumbersCircles4SelectedGo does.
    ''' </summary>
    Private Sub SortEntCircledNumbers4SelectedGo()
        Dim entCount, num As Integer
        Dim ents As Word.Endnotes
        Dim rng, rngEnts As Word.Range
        With wdObj.Selection
            ' rngType4Sorting 1 takes the endnotes of the selection's first section, and any other
            ' nonzero value takes those inside the selection. ents(1) and ents(entCount) need at
            ' least one endnote there.
            If rngType4Sorting = 1 Then
                ents = .Sections(1).Range.Endnotes
            Else
                ents = .Endnotes
            End If
            entCount = ents.Count
            ' rngNormal4CrSort runs from the first reference mark to the last one. It is shared
            ' with the footnote routine, so whichever selection pass ran last decides it.
            rngNormal4CrSort = .Document.Range(ents(1).Reference.Start, ents(entCount).Reference.End)
            rngEnts = ents(1).Range
            ' In Word mode the span starts one paragraph before the first endnote's text; in WPS
            ' it starts at that text. Its end then moves on by entCount paragraphs.
            If Not wpsVersion Then
                rngEnts.MoveStart(Word.WdUnits.wdParagraph, -1)
            End If
            rngEnts.MoveEnd(Word.WdUnits.wdParagraph, entCount)
        End With
        ' SortEntCircledNumbersCr4SelectedGo reads this span later, so this routine has to run
        ' before it.
        rngEnts4CrSort = rngEnts.Duplicate
        For i As Integer = 1 To entCount
            num = GetNoteNum(ents(i).Reference, True)
            rng = ents(i).Reference
            If IsRngInFieldCode(rng.Duplicate) Then CircleNoteMark(rng, num, False)
            prgsForm.IncrePrgs()
            rng = GetNoteMarkRng(ents(i).Range, True)
            If Not IsNothing(rng) AndAlso IsRngInFieldCode(rng.Duplicate) Then CircleNoteMark(rng, num, True)
            prgsForm.IncrePrgs()
        Next
    End Sub

    ''' <summary>
    ''' Footnote counterpart of SortEntCircledNumbers4AllGo. Each footnote gets its current number
    ''' on both marks, only where a mark is already circled, with two progress steps per footnote.
    ''' </summary>
    Private Sub SortFntCircledNumbers4AllGo()
        Dim doc As Word.Document = wdObj.ActiveDocument
        Dim rng As Word.Range
        Dim num As Integer
        For i As Integer = 1 To doc.Footnotes.Count
            num = GetNoteNum(doc.Footnotes.Item(i).Reference, False)
            rng = doc.Footnotes.Item(i).Reference
            If IsRngInFieldCode(rng.Duplicate) Then CircleNoteMark(rng, num, False)
            prgsForm.IncrePrgs()
            rng = GetNoteMarkRng(doc.Footnotes.Item(i).Range, False)
            If Not IsNothing(rng) AndAlso IsRngInFieldCode(rng.Duplicate) Then CircleNoteMark(rng, num, True)
            prgsForm.IncrePrgs()
        Next
    End Sub

    ''' <summary>
    ''' Footnote counterpart of SortEntCircledNumbers4SelectedGo. It stores rngNormal4CrSort and
    ''' rngFnts4CrSort for SortFntCircledNumbersCr4SelectedGo and needs at least one footnote in the
    ''' chosen span.
    ''' </summary>
    Private Sub SortFntCircledNumbers4SelectedGo()
        Dim fntCount, num As Integer
        Dim fnts As Word.Footnotes
        Dim rng, rngFnts As Word.Range
        With wdObj.Selection
            If rngType4Sorting = 1 Then
                fnts = .Sections(1).Range.Footnotes
            Else
                fnts = .Footnotes
            End If
            fntCount = fnts.Count
            rngNormal4CrSort = .Document.Range(fnts(1).Reference.Start, fnts(fntCount).Reference.End)
            rngFnts = fnts(1).Range
            If Not wpsVersion Then
                rngFnts.MoveStart(Word.WdUnits.wdParagraph, -1)
            End If
            rngFnts.MoveEnd(Word.WdUnits.wdParagraph, fntCount)
        End With
        rngFnts4CrSort = rngFnts.Duplicate
        For i As Integer = 1 To fntCount
            num = GetNoteNum(fnts(i).Reference, False)
            rng = fnts(i).Reference
            If IsRngInFieldCode(rng.Duplicate) Then CircleNoteMark(rng, num, False)
            prgsForm.IncrePrgs()
            rng = GetNoteMarkRng(fnts(i).Range, False)
            If Not IsNothing(rng) AndAlso IsRngInFieldCode(rng.Duplicate) Then CircleNoteMark(rng, num, True)
            prgsForm.IncrePrgs()
        Next
    End Sub

    ''' <summary>
    ''' SortEntCircledNumbersCr4AllGo kept to the spans that SortEntCircledNumbers4SelectedGo stored
    ''' in rngNormal4CrSort and rngEnts4CrSort. A match outside them ends its pass.
    ''' </summary>
    Private Sub SortEntCircledNumbersCr4SelectedGo()
        Dim rng As Word.Range, circleRng As Word.Range, foundRng As Word.Range
        Dim fld As Word.Field, fldRng As Word.Range
        Dim num As Integer
        ' Working on duplicates keeps the stored spans from being collapsed or widened here.
        Dim rngNormal As Word.Range = rngNormal4CrSort.Duplicate
        Dim rngEnts As Word.Range = rngEnts4CrSort.Duplicate

        rng = rngNormal.Duplicate
        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"

            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop

            While .Execute()
                foundRng = rng.Duplicate
                ' After the first collapse rng is an empty point, so Execute searches on toward
                ' the document end. This test ends the pass at the first match beyond the stored
                ' span.
                If (Not foundRng.InRange(rngNormal)) Then Exit While
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If (Not IsRngInEndnoteCr(foundRng)) Then Continue While

                circleRng = GetRng4CircledNumbersCr(foundRng.Duplicate)
                If (IsNothing(circleRng)) Then
                    fldRng = GetFieldRng4mInnerRng(foundRng.Duplicate)

                    fld = AddFieldBraces4Rng(fldRng)
                    circleRng = fld.Code

                    circleRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                    circleRng.InsertAfter(" ")
                    circleRng.MoveEnd(Word.WdUnits.wdCharacter, -1)
                End If

                num = GetNum4CircledNumbersCr(circleRng)
                circleRng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                If (num <= 0 OrElse num >= 1000) Then Continue While

                InsertCircledNum(num, False, circleRng)
                If (Not wpsVersion) Then
                    circleRng.MoveStart(Word.WdUnits.wdCharacter, 1)
                    circleRng.Delete()
                End If

            End While
        End With

        ' The endnote span is widened by one more paragraph before its pass.
        rngEnts.MoveEnd(Word.WdUnits.wdParagraph, 1)
        rng = rngEnts.Duplicate
        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"

            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop

            While .Execute()
                foundRng = rng.Duplicate
                If (Not foundRng.InRange(rngEnts)) Then Exit While
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If (Not IsRngInEndnoteCr(foundRng)) Then Continue While

                circleRng = GetRng4CircledNumbersCr(foundRng.Duplicate)
                If (IsNothing(circleRng)) Then
                    fldRng = GetFieldRng4mInnerRng(foundRng.Duplicate)

                    fld = AddFieldBraces4Rng(fldRng)
                    circleRng = fld.Code

                    circleRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                    circleRng.InsertAfter(" ")
                    circleRng.MoveEnd(Word.WdUnits.wdCharacter, -1)
                End If

                num = GetNum4CircledNumbersCr(circleRng)
                circleRng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                If (num <= 0 OrElse num >= 1000) Then Continue While

                ' True gives cross-references inside endnote text the note look.
                InsertCircledNum(num, True, circleRng)
                If (Not wpsVersion) Then
                    circleRng.MoveStart(Word.WdUnits.wdCharacter, 1)
                    circleRng.Delete()
                End If

            End While
        End With
    End Sub

    ''' <summary>
    ''' Footnote counterpart of SortEntCircledNumbersCr4SelectedGo, kept to rngNormal4CrSort and
    ''' rngFnts4CrSort. A match outside the span ends that pass.
    ''' </summary>
    Private Sub SortFntCircledNumbersCr4SelectedGo()
        Dim rng As Word.Range, circleRng As Word.Range, foundRng As Word.Range
        Dim fld As Word.Field, fldRng As Word.Range
        Dim num As Integer
        Dim rngNormal As Word.Range = rngNormal4CrSort.Duplicate
        Dim rngFnts As Word.Range = rngFnts4CrSort.Duplicate

        rng = rngNormal.Duplicate
        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"

            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop

            While .Execute()
                foundRng = rng.Duplicate
                If (Not foundRng.InRange(rngNormal)) Then Exit While
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If (Not IsRngInFootnoteCr(foundRng)) Then Continue While

                circleRng = GetRng4CircledNumbersCr(foundRng.Duplicate)
                If (IsNothing(circleRng)) Then
                    fldRng = GetFieldRng4mInnerRng(foundRng.Duplicate)

                    fld = AddFieldBraces4Rng(fldRng)
                    circleRng = fld.Code

                    circleRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                    circleRng.InsertAfter(" ")
                    circleRng.MoveEnd(Word.WdUnits.wdCharacter, -1)
                End If

                num = GetNum4CircledNumbersCr(circleRng)
                circleRng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                If (num <= 0 OrElse num >= 1000) Then Continue While

                InsertCircledNum(num, False, circleRng)
                If (Not wpsVersion) Then
                    circleRng.MoveStart(Word.WdUnits.wdCharacter, 1)
                    circleRng.Delete()
                End If

            End While
        End With

        ' The footnote span is widened by one more paragraph before its pass.
        rngFnts.MoveEnd(Word.WdUnits.wdParagraph, 1)
        rng = rngFnts.Duplicate
        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"

            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop

            While .Execute()
                foundRng = rng.Duplicate
                If (Not foundRng.InRange(rngFnts)) Then Exit While
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If (Not IsRngInFootnoteCr(foundRng)) Then Continue While

                circleRng = GetRng4CircledNumbersCr(foundRng.Duplicate)
                If (IsNothing(circleRng)) Then
                    fldRng = GetFieldRng4mInnerRng(foundRng.Duplicate)

                    fld = AddFieldBraces4Rng(fldRng)
                    circleRng = fld.Code

                    circleRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                    circleRng.InsertAfter(" ")
                    circleRng.MoveEnd(Word.WdUnits.wdCharacter, -1)
                End If

                num = GetNum4CircledNumbersCr(circleRng)
                circleRng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                If (num <= 0 OrElse num >= 1000) Then Continue While

                InsertCircledNum(num, True, circleRng)
                If (Not wpsVersion) Then
                    circleRng.MoveStart(Word.WdUnits.wdCharacter, 1)
                    circleRng.Delete()
                End If

            End While
        End With
    End Sub

    ''' <summary>
    ''' Any exception while reading the selection's endnotes counts as none selected. Otherwise the
    ''' result is True when at least one endnote lies in the selection.
    ''' </summary>
    Private Function IsEndnoteSelected() As Boolean
        Dim selObj As Word.Selection, num As Integer
        selObj = wdObj.Selection
        Try
            num = selObj.Endnotes.Count
        Catch ex As Exception
            Return False
        End Try

        If (num > 0) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Footnote counterpart of IsEndnoteSelected, with the same handling of exceptions.
    ''' </summary>
    Private Function IsFootnoteSelected() As Boolean
        Dim selObj As Word.Selection, num As Integer
        selObj = wdObj.Selection
        Try
            num = selObj.Footnotes.Count
        Catch ex As Exception
            Return False
        End Try

        If (num > 0) Then Return True
        Return False
    End Function

    Private Sub SortEntCircledNumbersGo()
        ' rngType4Sorting 0 means the whole document. Any other value limits the work to the
        ' selection or to its first section.
        If (rngType4Sorting = 0) Then
            SortEntCircledNumbers4AllGo()
        Else
            SortEntCircledNumbers4SelectedGo()
        End If
    End Sub

    ''' <summary>
    ''' The selection form reads spans stored by SortEntCircledNumbers4SelectedGo, so
    ''' SortEntCircledNumbersGo must run first with the same setting.
    ''' </summary>
    Private Sub SortEntCircledNumbersCrGo()
        If (rngType4Sorting = 0) Then
            SortEntCircledNumbersCr4AllGo()
        Else
            SortEntCircledNumbersCr4SelectedGo()
        End If
    End Sub

    Private Sub SortFntCircledNumbersGo()
        If (rngType4Sorting = 0) Then
            SortFntCircledNumbers4AllGo()
        Else
            SortFntCircledNumbers4SelectedGo()
        End If
    End Sub

    ''' <summary>
    ''' Likewise, the footnote selection form needs SortFntCircledNumbersGo to have stored its spans
    ''' first.
    ''' </summary>
    Private Sub SortFntCircledNumbersCrGo()
        If (rngType4Sorting = 0) Then
            SortFntCircledNumbersCr4AllGo()
        Else
            SortFntCircledNumbersCr4SelectedGo()
        End If
    End Sub

    ''' <summary>
    ''' Removal dispatchers use the same split by rngType4Sorting as the sorting ones.
    ''' </summary>
    Private Sub RemoveFntNumbersCirclesGo()
        If (rngType4Sorting = 0) Then
            RemoveFntNumbersCircles4AllGo()
        Else
            RemoveFntNumbersCircles4SelectedGo()
        End If
    End Sub

    Private Sub RemoveFntNumbersCrCirclesGo()
        If (rngType4Sorting = 0) Then
            RemoveFntNumbersCrCircles4AllGo()
        Else
            RemoveFntNumbersCrCircles4SelectedGo()
        End If
    End Sub

    Private Sub RemoveEntNumbersCirclesGo()
        If (rngType4Sorting = 0) Then
            RemoveEntNumbersCircles4AllGo()
        Else
            RemoveEntNumbersCircles4SelectedGo()
        End If
    End Sub

    Private Sub RemoveEntNumbersCrCirclesGo()
        If (rngType4Sorting = 0) Then
            RemoveEntNumbersCrCircles4AllGo()
        Else
            RemoveEntNumbersCrCircles4SelectedGo()
        End If
    End Sub
End Class
