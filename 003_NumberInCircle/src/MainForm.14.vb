' Takes footnote and endnote numbers out of the fields that wrap them in the active document,
' keeping the numbers themselves. Cr methods search NOTEREF field codes that IsRngInFootnoteCr or
' IsRngInEndnoteCr accept and GetRng4CircledNumbersCr resolves; the others act on note marks (^f,
' ^e) that IsRngInFieldCode finds inside field code. Each hit goes the same way: capture the
' field, copy the content as WordOpenXML, delete it, re-insert it with InsertXML, run
' RemoveParaSign unless wpsVersion is set, then delete the field. AllGo methods scan the main
' story, then the note story. Selected mark passes store spans in rngNormal4CrSort and
' rngFnts4CrSort or rngEnts4CrSort for the selected Cr passes, so those must run first.
Imports System.Drawing.Imaging
Imports System.Windows.Forms.PaintEventArgs
Imports System.Drawing.Drawing2D
Imports System.Xml
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports System.Runtime.InteropServices
Imports System.Math
Imports NumberInCircle.PublicModule
Imports NumberInCircle.MainForm_ProgrammaticallyPresing
Imports NumberInCircle.ListNumberCiclModule
Imports NumberInCircle.BackupListNumberModule
Imports NumberInCircle.AddInXMLOptions
Imports NumberInCircle.ProcessingFilesModule
Imports System.Management
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "Variables"

#Region "Sorting"

#End Region

#End Region

#Region "Remove circled numbers"

    ''' <summary>
    ''' Runs a main-story pass first, then a footnote-story pass. A NOTEREF code is handled only if
    ''' IsRngInFootnoteCr accepts it and GetRng4CircledNumbersCr returns a range for it. That
    ''' range's inner content is lifted out and re-inserted at the search position, and its outer
    ''' field is deleted. Hits that either check rejects are left as they are, and the search moves
    ''' on past them.
    ''' </summary>
    Private Sub RemoveFntNumbersCrCircles4AllGo()
        Dim doc As Word.Document = wdObj.ActiveDocument
        Dim rng As Word.Range = doc.Content
        Dim rngFound, rngCircle As Word.Range
        Dim xmlText As String
        Dim fldMain, fldNote As Word.Field
        ' Find works on rng itself, so every successful Execute redefines rng as the match;
        ' wdFindStop ends the loop at the end of the story instead of wrapping to its start.
        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            Do While .Execute
                ' The match is copied before rng is collapsed to its end. The copy feeds the
                ' checks, and the collapsed rng makes the next Execute resume after this match, so
                ' the same hit is not found again.
                rngFound = rng.Duplicate
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If IsRngInFootnoteCr(rngFound) Then
                    ' A copy is passed so GetRng4CircledNumbersCr cannot move rngFound; a Nothing
                    ' result skips the hit.
                    rngCircle = GetRng4CircledNumbersCr(rngFound.Duplicate)
                    If Not IsNothing(rngCircle) Then
                        ' The field is taken from the full range, before the trim below drops its
                        ' first and last characters, and is held until its content has been
                        ' re-inserted.
                        fldMain = rngCircle.Fields(1)
                        ' Trimming one character from each end leaves the inner content: for a
                        ' range spanning positions 20 to 30, only 21 to 29 is copied and deleted.
                        rngCircle.MoveStart(Word.WdUnits.wdCharacter, 1)
                        rngCircle.MoveEnd(Word.WdUnits.wdCharacter, -1)
                        ' The pause and resume pair wraps only the WordOpenXML read; the deletes
                        ' and the insert that follow run after CustomRecordResume.
                        CustomRecordPause()
                        xmlText = rngCircle.WordOpenXML
                        CustomRecordResume()
                        ' Once the inner content is gone, the collapsed rng steps one character
                        ' forward, the character after that point is deleted, and the saved
                        ' package is inserted there.
                        rngCircle.Delete()
                        rng.Move(Word.WdUnits.wdCharacter, 1)
                        rng.Delete(Word.WdUnits.wdCharacter, 1)
                        rng.InsertXML(xmlText)
                        ' RemoveParaSign gets a copy, so nothing it does to its range can shift
                        ' rng, which the next Execute still searches from; with wpsVersion set the
                        ' step is skipped.
                        If Not wpsVersion Then
                            RemoveParaSign(rng.Duplicate)
                        End If
                        ' The field captured before the trim goes last, once its inner content has
                        ' been copied back into the document.
                        fldMain.Delete()
                    End If
                End If
            Loop
        End With
        ' Footnotes(1).Range expanded by WholeStory spans all footnotes, so the document needs at
        ' least one footnote or this indexer fails.
        rng = doc.Footnotes(1).Range
        rng.WholeStory()
        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            Do While .Execute
                rngFound = rng.Duplicate
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If IsRngInFootnoteCr(rngFound) Then
                    rngCircle = GetRng4CircledNumbersCr(rngFound.Duplicate)
                    If Not IsNothing(rngCircle) Then
                        fldNote = rngCircle.Fields(1)
                        rngCircle.MoveStart(Word.WdUnits.wdCharacter, 1)
                        rngCircle.MoveEnd(Word.WdUnits.wdCharacter, -1)
                        CustomRecordPause()
                        xmlText = rngCircle.WordOpenXML
                        CustomRecordResume()
                        rngCircle.Delete()
                        rng.Move(Word.WdUnits.wdCharacter, 1)
                        rng.Delete(Word.WdUnits.wdCharacter, 1)
                        rng.InsertXML(xmlText)
                        If Not wpsVersion Then
                            RemoveParaSign(rng.Duplicate)
                        End If
                        fldNote.Delete()
                    End If
                End If
            Loop
        End With
    End Sub

    ''' <summary>
    ''' The endnote version of RemoveFntNumbersCrCircles4AllGo: IsRngInEndnoteCr decides which
    ''' NOTEREF hits are handled, and the second pass runs over the endnote story.
    ''' </summary>
    Private Sub RemoveEntNumbersCrCircles4AllGo()
        Dim doc As Word.Document = wdObj.ActiveDocument
        Dim rng As Word.Range = doc.Content
        Dim rngFound, rngCircle As Word.Range
        Dim xmlText As String
        Dim fldMain, fldNote As Word.Field
        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            Do While .Execute
                rngFound = rng.Duplicate
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If IsRngInEndnoteCr(rngFound) Then
                    rngCircle = GetRng4CircledNumbersCr(rngFound.Duplicate)
                    If Not IsNothing(rngCircle) Then
                        fldMain = rngCircle.Fields(1)
                        rngCircle.MoveStart(Word.WdUnits.wdCharacter, 1)
                        rngCircle.MoveEnd(Word.WdUnits.wdCharacter, -1)
                        CustomRecordPause()
                        xmlText = rngCircle.WordOpenXML
                        CustomRecordResume()
                        rngCircle.Delete()
                        rng.Move(Word.WdUnits.wdCharacter, 1)
                        rng.Delete(Word.WdUnits.wdCharacter, 1)
                        rng.InsertXML(xmlText)
                        If Not wpsVersion Then
                            RemoveParaSign(rng.Duplicate)
                        End If
                        fldMain.Delete()
                    End If
                End If
            Loop
        End With
        ' Endnotes(1) requires at least one endnote in the document; WholeStory then widens the
        ' note range to the whole endnote story.
        rng = doc.Endnotes(1).Range
        rng.WholeStory()
        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            Do While .Execute
                rngFound = rng.Duplicate
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If IsRngInEndnoteCr(rngFound) Then
                    rngCircle = GetRng4CircledNumbersCr(rngFound.Duplicate)
                    If Not IsNothing(rngCircle) Then
                        fldNote = rngCircle.Fields(1)
                        rngCircle.MoveStart(Word.WdUnits.wdCharacter, 1)
                        rngCircle.MoveEnd(Word.WdUnits.wdCharacter, -1)
                        CustomRecordPause()
                        xmlText = rngCircle.WordOpenXML
                        CustomRecordResume()
                        rngCircle.Delete()
                        rng.Move(Word.WdUnits.wdCharacter, 1)
                        rng.Delete(Word.WdUnits.wdCharacter, 1)
                        rng.InsertXML(xmlText)
                        If Not wpsVersion Then
                            RemoveParaSign(rng.Duplicate)
                        End If
                        fldNote.Delete()
                    End If
                End If
            Loop
        End With
    End Sub

    ''' <summary>
    ''' Works only on the spans that RemoveEntNumbersCircles4SelectedGo stored, so that method must
    ''' have run first on the same selection; otherwise the spans are missing or belong to an
    ''' earlier selection.
    ''' </summary>
    Private Sub RemoveEntNumbersCrCircles4SelectedGo()
        Dim rng, rngFound, rngCircle, rngEnts As Word.Range
        ' Duplicates keep the stored fields untouched, so widening rngEnts below does not change
        ' rngEnts4CrSort.
        Dim rngNormal As Word.Range = rngNormal4CrSort.Duplicate
        rngEnts = rngEnts4CrSort.Duplicate
        rng = rngNormal.Duplicate
        Dim xmlText As String
        Dim fldMain, fldNote As Word.Field
        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            Do While .Execute
                rngFound = rng.Duplicate
                ' After the collapse, Find keeps searching past the span toward the end of the
                ' story, so the first match outside rngNormal ends the loop.
                If Not rngFound.InRange(rngNormal) Then Exit Do
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If IsRngInEndnoteCr(rngFound) Then
                    rngCircle = GetRng4CircledNumbersCr(rngFound.Duplicate)
                    If Not IsNothing(rngCircle) Then
                        fldMain = rngCircle.Fields(1)
                        rngCircle.MoveStart(Word.WdUnits.wdCharacter, 1)
                        rngCircle.MoveEnd(Word.WdUnits.wdCharacter, -1)
                        CustomRecordPause()
                        xmlText = rngCircle.WordOpenXML
                        CustomRecordResume()
                        rngCircle.Delete()
                        rng.Move(Word.WdUnits.wdCharacter, 1)
                        rng.Delete(Word.WdUnits.wdCharacter, 1)
                        rng.InsertXML(xmlText)
                        If Not wpsVersion Then
                            RemoveParaSign(rng.Duplicate)
                        End If
                        fldMain.Delete()
                    End If
                End If
            Loop
        End With
        ' The note span is grown by one more paragraph before the search, so a match near the end
        ' of the last note paragraph still passes the InRange test.
        rngEnts.MoveEnd(Word.WdUnits.wdParagraph, 1)
        rng = rngEnts.Duplicate
        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            Do While .Execute
                rngFound = rng.Duplicate
                If Not rngFound.InRange(rngEnts) Then Exit Do
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If IsRngInEndnoteCr(rngFound) Then
                    rngCircle = GetRng4CircledNumbersCr(rngFound.Duplicate)
                    If Not IsNothing(rngCircle) Then
                        fldNote = rngCircle.Fields(1)
                        rngCircle.MoveStart(Word.WdUnits.wdCharacter, 1)
                        rngCircle.MoveEnd(Word.WdUnits.wdCharacter, -1)
                        CustomRecordPause()
                        xmlText = rngCircle.WordOpenXML
                        CustomRecordResume()
                        rngCircle.Delete()
                        rng.Move(Word.WdUnits.wdCharacter, 1)
                        rng.Delete(Word.WdUnits.wdCharacter, 1)
                        rng.InsertXML(xmlText)
                        If Not wpsVersion Then
                            RemoveParaSign(rng.Duplicate)
                        End If
                        fldNote.Delete()
                    End If
                End If
            Loop
        End With
    End Sub

    ''' <summary>
    ''' Collects the footnotes of the selection and stores the text span, from the first to the last
    ''' reference, together with the note span for the Cr pass. It then moves each footnote mark
    ''' found inside field code out of its field and deletes the field. The main text is handled
    ''' first, then the notes.
    ''' </summary>
    Private Sub RemoveFntNumbersCircles4SelectedGo()
        Dim fntCount As Integer
        Dim fnts As Word.Footnotes
        Dim rng, rngFound, rngFnts, rngNormal As Word.Range
        Dim xmlText As String
        Dim fldMain, fldNote As Word.Field
        With wdObj.Selection
            ' A rngType4Sorting of 1 takes every footnote of the selection's first section; any
            ' other value takes only the footnotes inside the selection.
            If rngType4Sorting = 1 Then
                fnts = .Sections(1).Range.Footnotes
            Else
                fnts = .Footnotes
            End If
            fntCount = fnts.Count
            ' The text span runs from the first reference's start to the last reference's end, so
            ' references at 100 and 480 give 100 to 481; a selection with no footnotes makes
            ' fnts(1) fail.
            rngNormal = .Document.Range(fnts(1).Reference.Start, fnts(fntCount).Reference.End)
            rngFnts = fnts(1).Range
            ' When wpsVersion is not set, the note span starts one paragraph before the first
            ' note. It then ends fntCount paragraphs further on, one step per note, so three notes
            ' move the end three paragraphs.
            If Not wpsVersion Then
                rngFnts.MoveStart(Word.WdUnits.wdParagraph, -1)
            End If
            rngFnts.MoveEnd(Word.WdUnits.wdParagraph, fntCount)
        End With
        ' Copies are stored so RemoveFntNumbersCrCircles4SelectedGo later searches these same
        ' spans, even though rngFnts is widened below.
        rngNormal4CrSort = rngNormal.Duplicate
        rngFnts4CrSort = rngFnts.Duplicate
        rng = rngNormal.Duplicate
        With rng.Find
            .ClearFormatting()
            ' ^f is Word's Find code for a footnote reference mark.
            .Text = "^f"
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            Do While .Execute
                rngFound = rng.Duplicate
                If Not rngFound.InRange(rngNormal) Then Exit Do
                ' Only marks inside field code are moved; other marks are left in place and only
                ' count toward progress.
                If IsRngInFieldCode(rngFound.Duplicate) Then
                    ' With the mark at 40 to 41, the collapse puts rng at 41 and the move takes it
                    ' to 42, where one character is deleted. Deleting the mark then shifts rng
                    ' back to 41, and the copied mark is inserted there.
                    rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                    rng.Move(Word.WdUnits.wdCharacter, 1)
                    rng.Delete(Word.WdUnits.wdCharacter, 1)
                    ' The field is looked up from the mark while the mark still exists; after
                    ' rngFound.Delete there would be no inner range to start from.
                    fldMain = GetFld4mInnerRng(rngFound.Duplicate)
                    CustomRecordPause()
                    ' Deleting a note mark also deletes its note, so the mark is saved as
                    ' WordOpenXML first and rebuilt from that package by InsertXML.
                    xmlText = rngFound.WordOpenXML
                    CustomRecordResume()
                    rngFound.Delete()
                    rng.InsertXML(xmlText)
                    If Not wpsVersion Then
                        RemoveParaSign(rng.Duplicate)
                    End If
                    fldMain.Delete()
                End If
                ' Progress advances once per match inside the span, whether or not the match was
                ' handled.
                prgsForm.IncrePrgs()
            Loop
        End With
        ' Only the local range is widened; rngFnts4CrSort keeps the span as it was stored.
        rngFnts.MoveEnd(Word.WdUnits.wdParagraph, 1)
        rng = rngFnts.Duplicate
        With rng.Find
            .ClearFormatting()
            .Text = "^f"
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            Do While .Execute
                rngFound = rng.Duplicate
                If Not rngFound.InRange(rngFnts) Then Exit Do
                If IsRngInFieldCode(rngFound.Duplicate) Then
                    rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                    rng.Move(Word.WdUnits.wdCharacter, 1)
                    rng.Delete(Word.WdUnits.wdCharacter, 1)
                    fldNote = GetFld4mInnerRng(rngFound.Duplicate)
                    CustomRecordPause()
                    xmlText = rngFound.WordOpenXML
                    CustomRecordResume()
                    rngFound.Delete()
                    rng.InsertXML(xmlText)
                    If Not wpsVersion Then
                        RemoveParaSign(rng.Duplicate)
                    End If
                    fldNote.Delete()
                End If
                prgsForm.IncrePrgs()
            Loop
        End With
    End Sub

    ''' <summary>
    ''' RemoveFntNumbersCircles4SelectedGo over the whole document: every footnote mark in the text
    ''' and in the footnote story that sits in a field loses its field and the drawing after it.
    ''' </summary>
    Private Sub RemoveFntNumbersCircles4AllGo()
        ' Unlike the selected version, nothing is stored for a later Cr pass and no InRange test
        ' is needed, since each search runs to the end of its own story.
        Dim doc As Word.Document = wdObj.ActiveDocument
        Dim rng, rngFound As Word.Range
        Dim xmlText As String
        Dim fldMain, fldNote As Word.Field
        rng = doc.Content
        With rng.Find
            .ClearFormatting()
            .Text = "^f"
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            Do While .Execute
                rngFound = rng.Duplicate
                If IsRngInFieldCode(rngFound.Duplicate) Then
                    rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                    rng.Move(Word.WdUnits.wdCharacter, 1)
                    rng.Delete(Word.WdUnits.wdCharacter, 1)
                    fldMain = GetFld4mInnerRng(rngFound.Duplicate)
                    CustomRecordPause()
                    xmlText = rngFound.WordOpenXML
                    CustomRecordResume()
                    rngFound.Delete()
                    rng.InsertXML(xmlText)
                    If Not wpsVersion Then
                        RemoveParaSign(rng.Duplicate)
                    End If
                    fldMain.Delete()
                End If
                prgsForm.IncrePrgs()
            Loop
        End With
        ' At least one footnote must exist for Footnotes(1); WholeStory turns its range into the
        ' full footnote story, so every note is searched in one loop.
        rng = doc.Footnotes(1).Range
        rng.WholeStory()
        With rng.Find
            .ClearFormatting()
            .Text = "^f"
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            Do While .Execute
                rngFound = rng.Duplicate
                If IsRngInFieldCode(rngFound.Duplicate) Then
                    rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                    rng.Move(Word.WdUnits.wdCharacter, 1)
                    rng.Delete(Word.WdUnits.wdCharacter, 1)
                    fldNote = GetFld4mInnerRng(rngFound.Duplicate)
                    CustomRecordPause()
                    xmlText = rngFound.WordOpenXML
                    CustomRecordResume()
                    rngFound.Delete()
                    rng.InsertXML(xmlText)
                    If Not wpsVersion Then
                        RemoveParaSign(rng.Duplicate)
                    End If
                    fldNote.Delete()
                End If
                prgsForm.IncrePrgs()
            Loop
        End With
    End Sub

    ''' <summary>
    ''' The endnote counterpart of RemoveFntNumbersCircles4AllGo.
    ''' </summary>
    Private Sub RemoveEntNumbersCircles4AllGo()
        ' Same steps as the footnote version, with ^e, Word's Find code for an endnote reference
        ' mark, in the main story and then in the endnote story.
        Dim doc As Word.Document = wdObj.ActiveDocument
        Dim rng, rngFound As Word.Range
        Dim xmlText As String
        Dim fldMain, fldNote As Word.Field
        rng = doc.Content
        With rng.Find
            .ClearFormatting()
            .Text = "^e"
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            Do While .Execute
                rngFound = rng.Duplicate
                If IsRngInFieldCode(rngFound.Duplicate) Then
                    rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                    rng.Move(Word.WdUnits.wdCharacter, 1)
                    rng.Delete(Word.WdUnits.wdCharacter, 1)
                    fldMain = GetFld4mInnerRng(rngFound.Duplicate)
                    CustomRecordPause()
                    xmlText = rngFound.WordOpenXML
                    CustomRecordResume()
                    rngFound.Delete()
                    rng.InsertXML(xmlText)
                    If Not wpsVersion Then
                        RemoveParaSign(rng.Duplicate)
                    End If
                    fldMain.Delete()
                End If
                prgsForm.IncrePrgs()
            Loop
        End With
        ' Needs at least one endnote, since the endnote story is reached through Endnotes(1).
        rng = doc.Endnotes(1).Range
        rng.WholeStory()
        With rng.Find
            .ClearFormatting()
            .Text = "^e"
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            Do While .Execute
                rngFound = rng.Duplicate
                If IsRngInFieldCode(rngFound.Duplicate) Then
                    rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                    rng.Move(Word.WdUnits.wdCharacter, 1)
                    rng.Delete(Word.WdUnits.wdCharacter, 1)
                    fldNote = GetFld4mInnerRng(rngFound.Duplicate)
                    CustomRecordPause()
                    xmlText = rngFound.WordOpenXML
                    CustomRecordResume()
                    rngFound.Delete()
                    rng.InsertXML(xmlText)
                    If Not wpsVersion Then
                        RemoveParaSign(rng.Duplicate)
                    End If
                    fldNote.Delete()
                End If
                prgsForm.IncrePrgs()
            Loop
        End With
    End Sub

    ''' <summary>
    ''' The endnote counterpart of RemoveFntNumbersCircles4SelectedGo: ^e matches endnote marks, and
    ''' the spans go to rngNormal4CrSort and rngEnts4CrSort.
    ''' </summary>
    Private Sub RemoveEntNumbersCircles4SelectedGo()
        Dim entCount As Integer
        Dim ents As Word.Endnotes
        Dim rng, rngFound, rngEnts, rngNormal As Word.Range
        Dim xmlText As String
        Dim fldMain, fldNote As Word.Field
        With wdObj.Selection
            ' As with footnotes, a rngType4Sorting of 1 selects the first section's endnotes, and
            ' any other value selects the selection's own endnotes.
            If rngType4Sorting = 1 Then
                ents = .Sections(1).Range.Endnotes
            Else
                ents = .Endnotes
            End If
            entCount = ents.Count
            ' An empty endnote collection makes ents(1) fail, so the selection or section must
            ' hold at least one endnote.
            rngNormal = .Document.Range(ents(1).Reference.Start, ents(entCount).Reference.End)
            rngEnts = ents(1).Range
            If Not wpsVersion Then
                rngEnts.MoveStart(Word.WdUnits.wdParagraph, -1)
            End If
            rngEnts.MoveEnd(Word.WdUnits.wdParagraph, entCount)
        End With
        ' Stored before any search edits the document, for RemoveEntNumbersCrCircles4SelectedGo to
        ' reuse.
        rngNormal4CrSort = rngNormal.Duplicate
        rngEnts4CrSort = rngEnts.Duplicate
        rng = rngNormal.Duplicate
        With rng.Find
            .ClearFormatting()
            .Text = "^e"
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            Do While .Execute
                rngFound = rng.Duplicate
                ' A match past rngNormal ends the loop, because Find on the range runs on to the
                ' end of the story.
                If Not rngFound.InRange(rngNormal) Then Exit Do
                If IsRngInFieldCode(rngFound.Duplicate) Then
                    rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                    rng.Move(Word.WdUnits.wdCharacter, 1)
                    rng.Delete(Word.WdUnits.wdCharacter, 1)
                    fldMain = GetFld4mInnerRng(rngFound.Duplicate)
                    CustomRecordPause()
                    xmlText = rngFound.WordOpenXML
                    CustomRecordResume()
                    rngFound.Delete()
                    rng.InsertXML(xmlText)
                    If Not wpsVersion Then
                        RemoveParaSign(rng.Duplicate)
                    End If
                    fldMain.Delete()
                End If
                prgsForm.IncrePrgs()
            Loop
        End With
        ' The widening acts on the local rngEnts only. The copy already stored in rngEnts4CrSort
        ' keeps its earlier end, and RemoveEntNumbersCrCircles4SelectedGo widens that copy itself.
        rngEnts.MoveEnd(Word.WdUnits.wdParagraph, 1)
        rng = rngEnts.Duplicate
        With rng.Find
            .ClearFormatting()
            .Text = "^e"
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            Do While .Execute
                rngFound = rng.Duplicate
                If Not rngFound.InRange(rngEnts) Then Exit Do
                If IsRngInFieldCode(rngFound.Duplicate) Then
                    rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                    rng.Move(Word.WdUnits.wdCharacter, 1)
                    rng.Delete(Word.WdUnits.wdCharacter, 1)
                    fldNote = GetFld4mInnerRng(rngFound.Duplicate)
                    CustomRecordPause()
                    xmlText = rngFound.WordOpenXML
                    CustomRecordResume()
                    rngFound.Delete()
                    rng.InsertXML(xmlText)
                    If Not wpsVersion Then
                        RemoveParaSign(rng.Duplicate)
                    End If
                    fldNote.Delete()
                End If
                prgsForm.IncrePrgs()
            Loop
        End With
    End Sub

    ''' <summary>
    ''' The footnote counterpart of RemoveEntNumbersCrCircles4SelectedGo, on the spans that
    ''' RemoveFntNumbersCircles4SelectedGo stored in rngNormal4CrSort and rngFnts4CrSort.
    ''' </summary>
    Private Sub RemoveFntNumbersCrCircles4SelectedGo()
        Dim rng, rngFound, rngCircle, rngFnts As Word.Range
        ' These are copies of the spans saved by RemoveFntNumbersCircles4SelectedGo; if that
        ' method has not run on this selection, they hold no usable span.
        Dim rngNormal As Word.Range = rngNormal4CrSort.Duplicate
        rngFnts = rngFnts4CrSort.Duplicate
        rng = rngNormal.Duplicate
        Dim xmlText As String
        Dim fldMain, fldNote As Word.Field
        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            Do While .Execute
                rngFound = rng.Duplicate
                ' The InRange test is what confines the search to the span; after the collapse
                ' that follows, Find would otherwise run on to the end of the story.
                If Not rngFound.InRange(rngNormal) Then Exit Do
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If IsRngInFootnoteCr(rngFound) Then
                    rngCircle = GetRng4CircledNumbersCr(rngFound.Duplicate)
                    If Not IsNothing(rngCircle) Then
                        fldMain = rngCircle.Fields(1)
                        rngCircle.MoveStart(Word.WdUnits.wdCharacter, 1)
                        rngCircle.MoveEnd(Word.WdUnits.wdCharacter, -1)
                        CustomRecordPause()
                        xmlText = rngCircle.WordOpenXML
                        CustomRecordResume()
                        rngCircle.Delete()
                        rng.Move(Word.WdUnits.wdCharacter, 1)
                        rng.Delete(Word.WdUnits.wdCharacter, 1)
                        rng.InsertXML(xmlText)
                        If Not wpsVersion Then
                            RemoveParaSign(rng.Duplicate)
                        End If
                        fldMain.Delete()
                    End If
                End If
            Loop
        End With
        ' Extending by one paragraph takes in the whole last paragraph of the footnotes.
        rngFnts.MoveEnd(Word.WdUnits.wdParagraph, 1)
        rng = rngFnts.Duplicate
        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"
            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop
            Do While .Execute
                rngFound = rng.Duplicate
                ' The same bound applies on the note side: the first NOTEREF hit outside rngFnts
                ' stops the pass.
                If Not rngFound.InRange(rngFnts) Then Exit Do
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If IsRngInFootnoteCr(rngFound) Then
                    rngCircle = GetRng4CircledNumbersCr(rngFound.Duplicate)
                    If Not IsNothing(rngCircle) Then
                        ' fldNote follows the same order as fldMain above: it is captured before
                        ' the trim and deleted after the re-insert.
                        fldNote = rngCircle.Fields(1)
                        rngCircle.MoveStart(Word.WdUnits.wdCharacter, 1)
                        rngCircle.MoveEnd(Word.WdUnits.wdCharacter, -1)
                        CustomRecordPause()
                        xmlText = rngCircle.WordOpenXML
                        CustomRecordResume()
                        rngCircle.Delete()
                        rng.Move(Word.WdUnits.wdCharacter, 1)
                        rng.Delete(Word.WdUnits.wdCharacter, 1)
                        rng.InsertXML(xmlText)
                        If Not wpsVersion Then
                            RemoveParaSign(rng.Duplicate)
                        End If
                        fldNote.Delete()
                    End If
                End If
            Loop
        End With
    End Sub

#End Region

End Class
