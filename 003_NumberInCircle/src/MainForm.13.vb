Imports System
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

Partial Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' The caller's range object is collapsed by the Word branch. Callers that still need it should
    ''' pass a Duplicate.
    ''' </summary>
    Private Function IsRngInFieldCode(ByVal rng As Word.Range) As Boolean
        If wpsVersion Then
            '// die Logik im !wpsVersion Teil funktioniert beim wps-Tool nicht richtig
            '// Sobald der gesamte Inhalt in eine Feldfunktion integriert ist, wird immer gleich ein ganzer Absatz ausgewählt

            If (rng.Fields.Count <> 0) Then
                Return True
            End If
        Else
            Dim result As Boolean

            Dim ehteRng As Word.Range = rng.Duplicate
            Dim acvRng As Word.Range

            ' Collapsing to the start and searching backwards for "^d" finds the nearest field
            ' opening brace before the range.
            rng.Collapse(Word.WdCollapseDirection.wdCollapseStart)
            With rng.Find
                .ClearFormatting()
                .Text = "^d"

                .Forward = False
                .Wrap = Word.WdFindWrap.wdFindStop
                result = .Execute()
                If (result) Then
                    acvRng = rng.Duplicate
                    ' True only when the original range lies entirely inside the found field.
                    If (ehteRng.InRange(acvRng)) Then
                        Return True
                    End If
                End If
            End With
        End If

        Return False
    End Function

    Private Function GetRng4CircledNumbersCrWPS(ByVal rng As Word.Range) As Word.Range
        Dim fld As Word.Field
        Dim fldRng As Word.Range
        ' A circled number is an outer field wrapping exactly one inner field. Any other field
        ' count means it is not one.
        If (rng.Fields.Count <> 2) Then Return Nothing

        fld = rng.Fields.Item(1)
        ' Field 1 is the outer field because fields are ordered by start position.
        fldRng = fld.Code
        ' Widening by one character on each side takes in the outer field's braces.
        fldRng.MoveStart(Word.WdUnits.wdCharacter, -1)
        fldRng.MoveEnd(Word.WdUnits.wdCharacter, 1)

        Return fldRng
    End Function

    Private Function GetRng4CircledNumbersCrWord(ByVal rng As Word.Range) As Word.Range
        Dim result As Boolean, ret As Boolean

        Dim ehteRng As Word.Range = rng.Duplicate
        Dim acvRng As Word.Range

        ' This mutates the caller's range. Callers pass a Duplicate.
        rng.Collapse(Word.WdCollapseDirection.wdCollapseStart)
        With rng.Find
            .ClearFormatting()
            .Text = "^d"
            .Forward = False
            .Wrap = Word.WdFindWrap.wdFindStop
            ' The first backward search finds the inner field's opening brace.
            result = .Execute
            If (result) Then
                ' Collapsing before the found brace makes the next backward search skip it and
                ' reach the outer field's brace. If the first search failed, the second result is
                ' ignored.
                rng.Collapse(Word.WdCollapseDirection.wdCollapseStart)
            End If
            ret = .Execute()
            If (result) Then
                If (ret) Then
                    acvRng = rng.Duplicate
                    ' The outer field is returned only if it encloses the original match.
                    ' Otherwise the match is not wrapped and Nothing is returned.
                    If (ehteRng.InRange(acvRng)) Then
                        Return acvRng
                    End If
                End If
            End If
        End With
        Return Nothing
    End Function

    Private Function GetRng4CircledNumbersCr(ByVal rng As Word.Range) As Word.Range
        If (wpsVersion) Then
            Return GetRng4CircledNumbersCrWPS(rng)
        Else
            Return GetRng4CircledNumbersCrWord(rng)
        End If
    End Function

    Private Function GetNum4CircledNumbersCr(ByVal rng As Word.Range) As Integer
        Dim num As Integer, result As Integer
        Dim fld As Word.Field

        If (IsNothing(rng)) Then
            Return 0
        End If

        ' Nothing or any count other than two yields 0. Callers treat 0 as "skip".
        num = rng.Fields.Count
        If (num <> 2) Then
            Return 0
        End If

        ' Field 2 is the inner field that holds the number.
        fld = rng.Fields.Item(2)
        ' The field is updated first so the result reflects the current numbering, not a stale
        ' cached value.
        fld.Update()
        ' Values of 1000 or more yield 0. Zero or negative parses are returned as-is, so callers
        ' must still check num > 0.
        If (Integer.TryParse(fld.Result.Text, result) AndAlso result < 1000) Then
            Return result
        End If

        Return 0
    End Function

    Friend Sub SortSeqCircledNumbersGo()
        Dim errConstStr As String, promptStr As String
        Dim doc As Word.Document, rng As Word.Range, acvRng As Word.Range, eumRng As Word.Range
        Dim num As Integer

        doc = wdObj.ActiveDocument
        rng = doc.Content

        With rng.Find
            .ClearFormatting()
            .Text = "SEQ " + CircleNum.seqName

            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop

            While .Execute()
                acvRng = rng.Duplicate
                ' Collapsing past the match before any insertion keeps the next Execute moving
                ' forward and stops it from finding the same match again.
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                eumRng = GetRng4CircledNumbersCr(acvRng)
                ' The first unwrapped match ends the whole run. Numbers circled before it stay
                ' changed.
                If (IsNothing(eumRng)) Then
                    errConstStr = My.Resources.TadStrings.msgCircleSeqNumFailed

                    promptStr = IIf(wpsVersion, My.Resources.TadStrings.msgPromptWPS, My.Resources.TadStrings.msgPromptWord)
                    TadShowMsg(errConstStr, promptStr, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
                    Exit While
                End If

                num = GetNum4CircledNumbersCr(eumRng)
                eumRng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                If (num > 0) Then
                    InsertCircledNum(num, False, eumRng)
                End If

                ' Progress advances once per successfully wrapped match.
                prgsForm.IncrePrgs()
            End While
        End With
    End Sub

    Private Sub SortEntCircledNumbersCr4AllGo()
        Dim doc As Word.Document, rng As Word.Range, eumRng As Word.Range, acvRng As Word.Range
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
                acvRng = rng.Duplicate
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                ' Matches that are not endnote references are skipped. These are treated as
                ' footnote NOTEREFs or other references.
                If (Not IsRngInEndnoteCr(acvRng)) Then Continue While

                eumRng = GetRng4CircledNumbersCr(acvRng.Duplicate)
                ' A reference without an outer field gets new braces built around its inner field.
                If (IsNothing(eumRng)) Then
                    fldRng = GetFieldRng4mInnerRng(acvRng.Duplicate)

                    fld = AddFieldBraces4Rng(fldRng)
                    eumRng = fld.Code

                    eumRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                    ' InsertAfter grows the range over the new space. The MoveEnd that follows
                    ' shrinks it back so the space stays outside.
                    eumRng.InsertAfter(" ")
                    eumRng.MoveEnd(Word.WdUnits.wdCharacter, -1)
                End If

                num = GetNum4CircledNumbersCr(eumRng)
                eumRng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                ' Only 1 to 999 are circled. Anything else is left untouched.
                If (num <= 0 OrElse num >= 1000) Then Continue While

                ' False is used for references in the main text. The note-story pass below passes
                ' True.
                InsertCircledNum(num, False, eumRng)
                ' The cleanup after insertion runs only in Word. WPS keeps the range as inserted.
                If (Not wpsVersion) Then
                    eumRng.MoveStart(Word.WdUnits.wdCharacter, 1)
                    eumRng.Delete()
                End If

            End While
        End With

        ' Item(1) only serves to reach the endnote story, and WholeStory then covers all endnotes.
        ' This requires at least one endnote to exist.
        rng = doc.Endnotes.Item(1).Range
        rng.WholeStory()
        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"

            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop

            While .Execute()
                acvRng = rng.Duplicate
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If (Not IsRngInEndnoteCr(acvRng)) Then Continue While

                eumRng = GetRng4CircledNumbersCr(acvRng.Duplicate)
                If (IsNothing(eumRng)) Then
                    fldRng = GetFieldRng4mInnerRng(acvRng.Duplicate)

                    fld = AddFieldBraces4Rng(fldRng)
                    eumRng = fld.Code

                    eumRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                    eumRng.InsertAfter(" ")
                    eumRng.MoveEnd(Word.WdUnits.wdCharacter, -1)
                End If

                num = GetNum4CircledNumbersCr(eumRng)
                eumRng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                If (num <= 0 OrElse num >= 1000) Then Continue While

                InsertCircledNum(num, True, eumRng)
                If (Not wpsVersion) Then
                    eumRng.MoveStart(Word.WdUnits.wdCharacter, 1)
                    eumRng.Delete()
                End If

            End While
        End With
    End Sub

    Private Sub SortFntCircledNumbersCr4AllGo()
        Dim doc As Word.Document, rng As Word.Range, eumRng As Word.Range, acvRng As Word.Range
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
                acvRng = rng.Duplicate
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If (Not IsRngInFootnoteCr(acvRng)) Then Continue While

                eumRng = GetRng4CircledNumbersCr(acvRng.Duplicate)
                If (IsNothing(eumRng)) Then
                    fldRng = GetFieldRng4mInnerRng(acvRng.Duplicate)

                    fld = AddFieldBraces4Rng(fldRng)
                    eumRng = fld.Code

                    eumRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                    eumRng.InsertAfter(" ")
                    eumRng.MoveEnd(Word.WdUnits.wdCharacter, -1)
                End If

                num = GetNum4CircledNumbersCr(eumRng)
                eumRng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                If (num <= 0 OrElse num >= 1000) Then Continue While

                InsertCircledNum(num, False, eumRng)
                If (Not wpsVersion) Then
                    eumRng.MoveStart(Word.WdUnits.wdCharacter, 1)
                    eumRng.Delete()
                End If

            End While
        End With

        ' Item(1) only reaches the footnote story and requires at least one footnote.
        rng = doc.Footnotes.Item(1).Range
        rng.WholeStory()

        With rng.Find
            .ClearFormatting()
            .Text = "NOTEREF _"

            .Forward = True
            .Wrap = Word.WdFindWrap.wdFindStop

            While .Execute()
                acvRng = rng.Duplicate
                rng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)
                If (Not IsRngInFootnoteCr(acvRng)) Then Continue While

                eumRng = GetRng4CircledNumbersCr(acvRng.Duplicate)
                If (IsNothing(eumRng)) Then
                    fldRng = GetFieldRng4mInnerRng(acvRng.Duplicate)

                    fld = AddFieldBraces4Rng(fldRng)
                    eumRng = fld.Code

                    eumRng.MoveEnd(Word.WdUnits.wdCharacter, 1)
                    eumRng.InsertAfter(" ")
                    eumRng.MoveEnd(Word.WdUnits.wdCharacter, -1)
                End If

                num = GetNum4CircledNumbersCr(eumRng)
                eumRng.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                If (num <= 0 OrElse num >= 1000) Then Continue While

                InsertCircledNum(num, True, eumRng)
                If (Not wpsVersion) Then
                    eumRng.MoveStart(Word.WdUnits.wdCharacter, 1)
                    eumRng.Delete()
                End If

            End While
        End With
    End Sub

    Private Function IsEndnoteSelected() As Boolean
        Dim selObj As Word.Selection, num As Integer
        selObj = wdObj.Selection
        ' Reading Endnotes from some selections can throw. Any failure is treated as "no endnote
        ' selected".
        Try
            num = selObj.Endnotes.Count
        Catch ex As Exception
            Return False
        End Try

        If (num > 0) Then Return True
        Return False
    End Function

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
        If (rngType4Sorting = 0) Then
            SortEntCircledNumbers4AllGo()
        Else
            SortEntCircledNumbers4SelectedGo()
        End If
    End Sub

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

    Private Sub SortFntCircledNumbersCrGo()
        If (rngType4Sorting = 0) Then
            SortFntCircledNumbersCr4AllGo()
        Else
            SortFntCircledNumbersCr4SelectedGo()
        End If
    End Sub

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
