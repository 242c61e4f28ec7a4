' Word paragraph-formatting helpers and licence-id routines for the main form. The formatting
' helpers take template values, each a number plus an integer unit code, and convert them to
' points with the Word application's conversion functions. They write the results to a paragraph
' or paragraph format, mostly the first paragraph of the current selection. Heading recognition
' builds case-insensitive regular expressions: fixed patterns for science theses, or per-level
' patterns from each heading style's modifiers and number style, which IsRegMatch then tests text
' against. The licence routines derive a machine-bound id from a code with MD5, compare it with
' the NicId stored in the mru XML, and rewrite that id's ninth character as "1" or "l".
Option Explicit On
Option Infer Off
Imports Microsoft.Office.Core

Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Win32

Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices 'for API calls/structures

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Windows hook id for a low-level mouse hook, the value SetWindowsHookEx expects for that hook
    ''' type.
    ''' </summary>
    Private Const WH_MOUSE_LL As Integer = 14

#Region "    排版-中文理工科论文"
    ''' <summary>
    ''' Gives the selected paragraphs the first-line indent of the current template's body text,
    ''' keeping its unit, so character-based indents stay character-based.
    ''' </summary>
    Private Sub AddParaFirstLineIndent()
        Dim tns As ThesisNormalStyle = ThesisTemplateSetups(Me.CurTemplateSetupID).normalStyle
        ' Only the two first-line fields are filled, and SetFirstLineIndent reads nothing else
        ' from the structure.
        Dim firstLineIndent As New ModTypeDef.ThesisParaStyle2
        With firstLineIndent
            .firstLineIndentValue = tns.firstLineIndentValue
            .firstLineIndentUnit = tns.firstLineIndentUnit
        End With
        '将pf的首行缩进设置为与body正文一致
        SetFirstLineIndent(wdObj.Selection.ParagraphFormat, firstLineIndent)
    End Sub
    ''' <summary>
    ''' Clears only the top border of the first paragraph in the selection; its other borders and
    ''' any further selected paragraphs keep their lines.
    ''' </summary>
    Private Sub RemoveParaTopLine()
        Dim brd As Word.Border
        brd = wdObj.Selection.Paragraphs(1).Format.Borders(WdBorderType.wdBorderTop)
        brd.LineStyle = WdLineStyle.wdLineStyleNone
        brd = Nothing
    End Sub
    ''' <summary>
    ''' A positive value in either points or character units counts as indented, so zero or a
    ''' negative (hanging) first-line indent returns False.
    ''' </summary>
    Private Function IsCurParaFirstLineIndented() As Boolean
        Dim pf As Word.ParagraphFormat
        pf = wdObj.Selection.Paragraphs(1).Format
        If pf.FirstLineIndent > 0 OrElse pf.CharacterUnitFirstLineIndent > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Any line style other than none counts, so a dashed or double rule above the first selected
    ''' paragraph also returns True.
    ''' </summary>
    Private Function IsCurParaTopLined() As Boolean
        Dim pf As Word.ParagraphFormat
        pf = wdObj.Selection.Paragraphs(1).Format
        If pf.Borders(WdBorderType.wdBorderTop).LineStyle = WdLineStyle.wdLineStyleNone Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Mirrors IsCurParaTopLined for the bottom border of the first selected paragraph.
    ''' </summary>
    Private Function IsCurParaBottomLined() As Boolean
        Dim pf As Word.ParagraphFormat
        pf = wdObj.Selection.Paragraphs(1).Format
        If pf.Borders(WdBorderType.wdBorderBottom).LineStyle = WdLineStyle.wdLineStyleNone Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Unit codes: 0 points, 1 lines, 2 inches, 3 centimetres, 4 millimetres, each with a 0.7 pt
    ''' floor; any other code writes the value unconverted as exact points with no floor. Only unit
    ''' 1 uses the multiple rule; the rest use at-least.
    ''' </summary>
    Private Sub SetLineSpacing(ByVal paraFormat As Word.ParagraphFormat, _
                               ByVal lineSpacingValue As Decimal, _
                               ByVal lineSpacingUnit As Integer)
        Dim spacingPts As Single
        With paraFormat
            If lineSpacingUnit = 0 Then
                .LineSpacingRule = WdLineSpacing.wdLineSpaceAtLeast
                spacingPts = CSng(lineSpacingValue)
                ' A value of 0.5 pt or any negative value is raised to 0.7 pt before it reaches
                ' Word.
                .LineSpacing = IIf(spacingPts < 0.7, 0.7, spacingPts)
            ElseIf lineSpacingUnit = 1 Then
                .LineSpacingRule = WdLineSpacing.wdLineSpaceMultiple
                ' LinesToPoints counts 12 pt per line, so 1.5 becomes 18 pt, which Word reads
                ' under the multiple rule as one and a half lines.
                spacingPts = wdObj.LinesToPoints(CSng(lineSpacingValue))
                .LineSpacing = IIf(spacingPts < 0.7, 0.7, spacingPts)
            ElseIf lineSpacingUnit = 2 Then
                .LineSpacingRule = WdLineSpacing.wdLineSpaceAtLeast
                spacingPts = wdObj.InchesToPoints(CSng(lineSpacingValue))
                .LineSpacing = IIf(spacingPts < 0.7, 0.7, spacingPts)
            ElseIf lineSpacingUnit = 3 Then
                .LineSpacingRule = WdLineSpacing.wdLineSpaceAtLeast
                ' For example, 0.5 cm converts to about 14.17 pt, written as a minimum line
                ' height.
                spacingPts = wdObj.CentimetersToPoints(CSng(lineSpacingValue))
                .LineSpacing = IIf(spacingPts < 0.7, 0.7, spacingPts)
            ElseIf lineSpacingUnit = 4 Then
                .LineSpacingRule = WdLineSpacing.wdLineSpaceAtLeast
                spacingPts = wdObj.MillimetersToPoints(CSng(lineSpacingValue))
                .LineSpacing = IIf(spacingPts < 0.7, 0.7, spacingPts)
            Else
                .LineSpacingRule = WdLineSpacing.wdLineSpaceExactly
                .LineSpacing = CSng(lineSpacingValue)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Indent unit codes differ from the spacing codes: 0 points, 1 inches, 2 centimetres, 3
    ''' millimetres, and any other code means characters.
    ''' </summary>
    Private Sub SetLeftIndent(ByVal para As Word.Paragraph, ByVal tps As ModTypeDef.ThesisParaStyle2)

        Dim liv As Decimal = tps.leftIndentValue
        Dim liu As Integer = tps.leftIndentUnit
        With para.Format
            If liu = 0 Then
                ' The character-unit indent is cleared in every fixed-length branch, so only the
                ' point value set next remains.
                .CharacterUnitLeftIndent = 0
                .LeftIndent = CSng(liv)
            ElseIf liu = 1 Then
                .CharacterUnitLeftIndent = 0
                .LeftIndent = wdObj.InchesToPoints(CSng(liv))
            ElseIf liu = 2 Then
                .CharacterUnitLeftIndent = 0
                .LeftIndent = wdObj.CentimetersToPoints(CSng(liv))
            ElseIf liu = 3 Then
                .CharacterUnitLeftIndent = 0
                .LeftIndent = wdObj.MillimetersToPoints(CSng(liv))
            Else
                ' Character branch: a value of 2 first sets about 56.7 pt (2 cm), then sets the
                ' indent to 2 characters; the character assignment comes second.
                .LeftIndent = wdObj.CentimetersToPoints(CSng(liv))
                .CharacterUnitLeftIndent = CSng(liv)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Same unit rules as the Paragraph overload above, but applied to a ParagraphFormat such as
    ''' the selection's; the two must be changed together.
    ''' </summary>
    Private Sub SetLeftIndent(ByVal paraFormat As Word.ParagraphFormat, ByVal tps As ModTypeDef.ThesisParaStyle2)

        Dim liv As Decimal = tps.leftIndentValue
        Dim liu As Integer = tps.leftIndentUnit
        With paraFormat
            If liu = 0 Then
                .CharacterUnitLeftIndent = 0
                .LeftIndent = CSng(liv)
            ElseIf liu = 1 Then
                .CharacterUnitLeftIndent = 0
                .LeftIndent = wdObj.InchesToPoints(CSng(liv))
            ElseIf liu = 2 Then
                .CharacterUnitLeftIndent = 0
                .LeftIndent = wdObj.CentimetersToPoints(CSng(liv))
            ElseIf liu = 3 Then
                .CharacterUnitLeftIndent = 0
                .LeftIndent = wdObj.MillimetersToPoints(CSng(liv))
            Else
                .LeftIndent = wdObj.CentimetersToPoints(CSng(liv))
                .CharacterUnitLeftIndent = CSng(liv)
            End If
        End With
    End Sub
    ''' <summary>
    ''' First-line counterpart of SetLeftIndent with the same unit codes; for example, value 2 with
    ''' unit 4 gives a two-character first-line indent, with 2 cm in points written first.
    ''' </summary>
    Private Sub SetFirstLineIndent(ByVal para As Word.Paragraph, ByVal tps As ModTypeDef.ThesisParaStyle2)

        Dim fliv As Decimal = tps.firstLineIndentValue
        Dim fliu As Integer = tps.firstLineIndentUnit
        With para.Format
            If fliu = 0 Then
                .CharacterUnitFirstLineIndent = 0
                .FirstLineIndent = CSng(fliv)
            ElseIf fliu = 1 Then
                .CharacterUnitFirstLineIndent = 0
                .FirstLineIndent = wdObj.InchesToPoints(CSng(fliv))
            ElseIf fliu = 2 Then
                .CharacterUnitFirstLineIndent = 0
                .FirstLineIndent = wdObj.CentimetersToPoints(CSng(fliv))
            ElseIf fliu = 3 Then
                .CharacterUnitFirstLineIndent = 0
                .FirstLineIndent = wdObj.MillimetersToPoints(CSng(fliv))
            Else
                .FirstLineIndent = wdObj.CentimetersToPoints(CSng(fliv))
                .CharacterUnitFirstLineIndent = CSng(fliv)
            End If
        End With
    End Sub
    ''' <summary>
    ''' ParagraphFormat overload of the routine above, the one AddParaFirstLineIndent uses for
    ''' Selection.ParagraphFormat.
    ''' </summary>
    Private Sub SetFirstLineIndent(ByVal paraFormat As Word.ParagraphFormat, ByVal tps As ModTypeDef.ThesisParaStyle2)

        Dim fliv As Decimal = tps.firstLineIndentValue
        Dim fliu As Integer = tps.firstLineIndentUnit
        With paraFormat
            If fliu = 0 Then
                .CharacterUnitFirstLineIndent = 0
                .FirstLineIndent = CSng(fliv)
            ElseIf fliu = 1 Then
                .CharacterUnitFirstLineIndent = 0
                .FirstLineIndent = wdObj.InchesToPoints(CSng(fliv))
            ElseIf fliu = 2 Then
                .CharacterUnitFirstLineIndent = 0
                .FirstLineIndent = wdObj.CentimetersToPoints(CSng(fliv))
            ElseIf fliu = 3 Then
                .CharacterUnitFirstLineIndent = 0
                .FirstLineIndent = wdObj.MillimetersToPoints(CSng(fliv))
            Else
                .FirstLineIndent = wdObj.CentimetersToPoints(CSng(fliv))
                .CharacterUnitFirstLineIndent = CSng(fliv)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Applies space before, space after and line spacing independently, each with its own unit
    ''' code: 0 points, 1 lines, 2 inches, 3 centimetres, 4 millimetres, and any other code means
    ''' auto spacing.
    ''' </summary>
    Private Sub SetSpacing(ByVal paraFormat As Word.ParagraphFormat, ByVal tps As ModTypeDef.ThesisParaStyle2)

        Dim sb As Decimal = tps.spaceBeforeValue
        Dim sa As Decimal = tps.spaceAfterValue
        Dim lv As Decimal = tps.lineSpacingValue

        Dim sbu As Integer = tps.spaceBeforeUnit
        Dim sau As Integer = tps.spaceAfterUnit
        Dim lu As Integer = tps.lineSpacingUnit

        Dim spacingPts As Single
        With paraFormat
            If sbu = 0 Then
                .SpaceBefore = CSng(sb)
            ElseIf sbu = 1 Then
                ' The line unit writes both the point value (0.5 lines gives 6 pt) and the
                ' grid-line count, so the paragraph carries both forms of the same space.
                .SpaceBefore = wdObj.LinesToPoints(CSng(sb))
                .LineUnitBefore = CSng(sb)
            ElseIf sbu = 2 Then
                .SpaceBefore = wdObj.InchesToPoints(CSng(sb))
            ElseIf sbu = 3 Then
                .SpaceBefore = wdObj.CentimetersToPoints(CSng(sb))
            ElseIf sbu = 4 Then
                .SpaceBefore = wdObj.MillimetersToPoints(CSng(sb))
            Else
                ' In the auto branch the configured value is ignored; 5 pt is written before auto
                ' spacing is turned on.
                .SpaceBefore = 5
                .SpaceBeforeAuto = True
            End If
            If sau = 0 Then
                .SpaceAfter = CSng(sa)
            ElseIf sau = 1 Then
                .SpaceAfter = wdObj.LinesToPoints(CSng(sa))
                .LineUnitAfter = CSng(sa)
            ElseIf sau = 2 Then
                .SpaceAfter = wdObj.InchesToPoints(CSng(sa))
            ElseIf sau = 3 Then
                .SpaceAfter = wdObj.CentimetersToPoints(CSng(sa))
            ElseIf sau = 4 Then
                .SpaceAfter = wdObj.MillimetersToPoints(CSng(sa))
            Else
                .SpaceAfter = 5
                .SpaceAfterAuto = True
            End If
            ' Same line-spacing rules and 0.7 pt floor as SetLineSpacing, except that the value is
            ' written before the rule here.
            If lu = 0 Then
                spacingPts = CSng(lv)
                .LineSpacing = IIf(spacingPts < 0.7, 0.7, spacingPts)
                .LineSpacingRule = WdLineSpacing.wdLineSpaceAtLeast
            ElseIf lu = 1 Then
                spacingPts = wdObj.LinesToPoints(CSng(lv))
                .LineSpacing = IIf(spacingPts < 0.7, 0.7, spacingPts)
                .LineSpacingRule = WdLineSpacing.wdLineSpaceMultiple
            ElseIf lu = 2 Then
                spacingPts = wdObj.InchesToPoints(CSng(lv))
                .LineSpacing = IIf(spacingPts < 0.7, 0.7, spacingPts)
                .LineSpacingRule = WdLineSpacing.wdLineSpaceAtLeast
            ElseIf lu = 3 Then
                spacingPts = wdObj.CentimetersToPoints(CSng(lv))
                .LineSpacing = IIf(spacingPts < 0.7, 0.7, spacingPts)
                .LineSpacingRule = WdLineSpacing.wdLineSpaceAtLeast
            ElseIf lu = 4 Then
                spacingPts = wdObj.MillimetersToPoints(CSng(lv))
                .LineSpacing = IIf(spacingPts < 0.7, 0.7, spacingPts)
                .LineSpacingRule = WdLineSpacing.wdLineSpaceAtLeast
            Else
                .LineSpacing = CSng(lv)
                .LineSpacingRule = WdLineSpacing.wdLineSpaceExactly
            End If
        End With
    End Sub
    ''' <summary>
    ''' The space-after part of SetSpacing, with the same unit codes and auto fallback, for callers
    ''' that change only that value.
    ''' </summary>
    Private Sub SetSpacingAfter(ByVal paraFormat As Word.ParagraphFormat, _
                                ByVal spaceAfterValue As Decimal, ByVal spaceAfterUnit As Integer)

        With paraFormat
            If spaceAfterUnit = 0 Then
                .SpaceAfter = CSng(spaceAfterValue)
            ElseIf spaceAfterUnit = 1 Then
                .SpaceAfter = wdObj.LinesToPoints(CSng(spaceAfterValue))
                .LineUnitAfter = CSng(spaceAfterValue)
            ElseIf spaceAfterUnit = 2 Then
                .SpaceAfter = wdObj.InchesToPoints(CSng(spaceAfterValue))
            ElseIf spaceAfterUnit = 3 Then
                .SpaceAfter = wdObj.CentimetersToPoints(CSng(spaceAfterValue))
            ElseIf spaceAfterUnit = 4 Then
                .SpaceAfter = wdObj.MillimetersToPoints(CSng(spaceAfterValue))
            Else
                .SpaceAfter = 5
                .SpaceAfterAuto = True
            End If
        End With
    End Sub
    ''' <summary>
    ''' The space-before part of SetSpacing, with the same unit codes and auto fallback.
    ''' </summary>
    Private Sub SetSpacingBefore(ByVal paraFormat As Word.ParagraphFormat, ByVal spaceBeforeValue As Decimal, ByVal spaceBeforeUnit As Integer)
        With paraFormat
            If spaceBeforeUnit = 0 Then
                .SpaceBefore = CSng(spaceBeforeValue)
            ElseIf spaceBeforeUnit = 1 Then
                .SpaceBefore = wdObj.LinesToPoints(CSng(spaceBeforeValue))
                .LineUnitBefore = CSng(spaceBeforeValue)
            ElseIf spaceBeforeUnit = 2 Then
                .SpaceBefore = wdObj.InchesToPoints(CSng(spaceBeforeValue))
            ElseIf spaceBeforeUnit = 3 Then
                .SpaceBefore = wdObj.CentimetersToPoints(CSng(spaceBeforeValue))
            ElseIf spaceBeforeUnit = 4 Then
                .SpaceBefore = wdObj.MillimetersToPoints(CSng(spaceBeforeValue))
            Else
                .SpaceBefore = 5
                .SpaceBeforeAuto = True
            End If
        End With
    End Sub
    ''' <summary>
    ''' Paragraph overload of SetSpacing: Word's Paragraph exposes the same spacing properties
    ''' directly, and both versions must keep identical unit rules.
    ''' </summary>
    Private Sub SetSpacing(ByVal para As Word.Paragraph, ByVal tps As ModTypeDef.ThesisParaStyle2)

        Dim sb As Decimal = tps.spaceBeforeValue
        Dim sa As Decimal = tps.spaceAfterValue
        Dim lv As Decimal = tps.lineSpacingValue

        Dim sbu As Integer = tps.spaceBeforeUnit
        Dim sau As Integer = tps.spaceAfterUnit
        Dim lu As Integer = tps.lineSpacingUnit

        Dim spacingPts As Single
        With para
            If sbu = 0 Then
                .SpaceBefore = CSng(sb)
            ElseIf sbu = 1 Then
                .SpaceBefore = wdObj.LinesToPoints(CSng(sb))
                .LineUnitBefore = CSng(sb)
            ElseIf sbu = 2 Then
                .SpaceBefore = wdObj.InchesToPoints(CSng(sb))
            ElseIf sbu = 3 Then
                .SpaceBefore = wdObj.CentimetersToPoints(CSng(sb))
            ElseIf sbu = 4 Then
                .SpaceBefore = wdObj.MillimetersToPoints(CSng(sb))
            Else
                .SpaceBefore = 5
                .SpaceBeforeAuto = True
            End If
            If sau = 0 Then
                .SpaceAfter = CSng(sa)
            ElseIf sau = 1 Then
                .SpaceAfter = wdObj.LinesToPoints(CSng(sa))
                .LineUnitAfter = CSng(sa)
            ElseIf sau = 2 Then
                .SpaceAfter = wdObj.InchesToPoints(CSng(sa))
            ElseIf sau = 3 Then
                .SpaceAfter = wdObj.CentimetersToPoints(CSng(sa))
            ElseIf sau = 4 Then
                .SpaceAfter = wdObj.MillimetersToPoints(CSng(sa))
            Else
                .SpaceAfter = 5
                .SpaceAfterAuto = True
            End If
            If lu = 0 Then
                spacingPts = CSng(lv)
                .LineSpacing = IIf(spacingPts < 0.7, 0.7, spacingPts)
                .LineSpacingRule = WdLineSpacing.wdLineSpaceAtLeast
            ElseIf lu = 1 Then
                spacingPts = wdObj.LinesToPoints(CSng(lv))
                .LineSpacing = IIf(spacingPts < 0.7, 0.7, spacingPts)
                .LineSpacingRule = WdLineSpacing.wdLineSpaceMultiple
            ElseIf lu = 2 Then
                spacingPts = wdObj.InchesToPoints(CSng(lv))
                .LineSpacing = IIf(spacingPts < 0.7, 0.7, spacingPts)
                .LineSpacingRule = WdLineSpacing.wdLineSpaceAtLeast
            ElseIf lu = 3 Then
                spacingPts = wdObj.CentimetersToPoints(CSng(lv))
                .LineSpacing = IIf(spacingPts < 0.7, 0.7, spacingPts)
                .LineSpacingRule = WdLineSpacing.wdLineSpaceAtLeast
            ElseIf lu = 4 Then
                spacingPts = wdObj.MillimetersToPoints(CSng(lv))
                .LineSpacing = IIf(spacingPts < 0.7, 0.7, spacingPts)
                .LineSpacingRule = WdLineSpacing.wdLineSpaceAtLeast
            Else
                .LineSpacing = CSng(lv)
                .LineSpacingRule = WdLineSpacing.wdLineSpaceExactly
            End If
        End With
    End Sub
    ''' <summary>
    ''' Sets a caption font: wfn is written to every non-Asian name slot, afn to the East Asian
    ''' slot, and size, bold and italic come from the paragraph style.
    ''' </summary>
    Private Sub SetFont4Caption(ByRef font As Word.Font, ByVal wfn As String, ByVal afn As String, ByVal tps As ThesisParaStyle2)
        With font
            Try
                ' An exception from any of the three name assignments is caught, so the East Asian
                ' name, size and style below are still applied.
                .NameAscii = wfn
                .NameOther = wfn
                .Name = wfn
            Catch ex As Exception
                .Name = ""
            End Try
            Try
                .NameFarEast = afn
            Catch ex As Exception
                .NameFarEast = ""
            End Try
            ' Size and emphasis are applied whether or not either font name was accepted.
            .Size = tps.fontSize
            .Bold = tps.fontBold
            .Italic = tps.fontItalic
        End With
    End Sub
    ''' <summary>
    ''' Fixed heading patterns for science theses. Each entry is a one-element array, so it has the
    ''' same shape as the per-level arrays from GetRegStrs.
    ''' </summary>
    Private Function GetRegStrsListScience() As List(Of String())
        Dim lst As New List(Of String())
        Dim delim As String
        ' Separator run allowed before and after a heading number: whitespace, ASCII or Chinese
        ' full stops, ASCII or full-width commas, and the enumeration comma.
        delim = "[\s\.。,，、]*"
        ' Requires at least one dot, so "3.2.1 " matches here, while a bare "3" is left to the
        ' fourth pattern.
        lst.Add(New String(0) {"^" & delim & "(\d{1,3}\.){1,8}\d{1,3}" & delim})
        ' Matching is case-insensitive in IsRegMatch, so "Chapter 2" and "CHAPTER b" both match.
        lst.Add(New String(0) {"^" & delim & "chapter\s*[0-9a-z]{1,3}" & delim})
        ' Matches forms such as "第 3 章" or "第十二章", with spaces allowed around the numeral.
        lst.Add(New String(0) {"^" & delim & "第\s*[0-9一二三四五六七八九十零〇]{1,3}\s*章" & delim})
        lst.Add(New String(0) {"^" & delim & "[0-9一二三四五六七八九十零〇]{1,3}" & delim})
        ' The appendix number is optional, so a heading of "附录" alone also matches.
        lst.Add(New String(0) {"^" & delim & "附\s*录\s*([0-9a-z一二三四五六七八九十零〇]{1,3}\s*){0,1}" & delim})
        lst.Add(New String(0) {"^" & delim & "appendix\s*([0-9a-z]{1,3}\s*){0,1}" & delim})
        Return lst
    End Function
    ''' <summary>
    ''' Per-level heading patterns for literature theses; list index 0 holds the level-1 patterns
    ''' and index 8 the level-9 patterns, all from the current template.
    ''' </summary>
    Private Function GetRegStrsListLiterature() As List(Of String())
        Dim lst As New List(Of String())
        Dim ts As TemplateSetup = Me.ThesisTemplateSetups(Me.CurTemplateSetupID)
        Dim hs() As ThesisHeadingStyle = _
            {ts.heading1Style, ts.heading2Style, ts.heading3Style, _
             ts.heading4Style, ts.heading5Style, ts.heading6Style, _
             ts.heading7Style, ts.heading8Style, ts.heading9Style}

        Dim i As Integer
        For i = 0 To 8
            lst.Add(GetRegStrs(hs(i)))
        Next
        Return lst
    End Function
    ''' <summary>
    ''' Escapes regex metacharacters so a heading modifier matches literally, for example "("
    ''' becomes "\(". Backslash is replaced first; done later, it would double the backslashes that
    ''' the other replacements add.
    ''' </summary>
    Private Function GetModifierWithSlash(ByVal m As String) As String
        Dim mods() As String = {"\", "^", "$", ".", "*", "+", "?", "=", "!", ":", "|", "/", "(", ")", "[", "]", "{", "}"}
        Dim mod0 As String
        For Each mod0 In mods
            m = m.Replace(mod0, "\" & mod0)
        Next
        Return m
    End Function
    ''' <summary>
    ''' Returns the first of the modifier alternatives, which are separated by ASCII or full-width
    ''' semicolons: "第;（" gives "第", and an empty string returns at once.
    ''' </summary>
    Private Function RetrieveModi(ByVal m As String) As String
        If m = "" Then Return "" Else Return m.Split(New String() {";", "；"}, StringSplitOptions.None)(0)
    End Function
    ''' <summary>
    ''' Builds one pattern for each pairing of a left and a right modifier alternative around the
    ''' number pattern chosen by the heading's number style, dropping duplicate pairings.
    ''' </summary>
    Private Function GetRegStrs(ByVal hs As ThesisHeadingStyle) As String()
        Dim leftModi() As String = hs.leftModi.Split(New String() {";", "；"}, StringSplitOptions.None)
        Dim rightModi() As String = hs.rightModi.Split(New String() {";", "；"}, StringSplitOptions.None)
        Dim numStr As String
        ' Number-style codes: 0 Arabic digits, 1 circled numbers up to 20, 2 and 3 upper and lower
        ' Roman letters, 4 and 5 upper and lower Latin letters, 6 Chinese numerals.
        Select Case hs.numStyle
            Case 0
                numStr = "[0-9]{1,3}"
            Case 1
                numStr = "[①②③④⑤⑥⑦⑧⑨⑩⑪⑫⑬⑭⑮⑯⑰⑱⑲⑳]"
            Case 2
                numStr = "[IVXLC]{1,10}"
            Case 3
                numStr = "[ivxlc]{1,10}"
            Case 4
                numStr = "[A-Z]{1,3}"
            Case 5
                numStr = "[a-z]{1,3}"
            Case 6
                numStr = "[一二三四五六七八九十零〇]{1,5}"
            Case Else
                ' Any other code, 7 included, falls back to the financial-form Chinese numerals.
                numStr = "[零壹贰叁肆伍陆柒捌玖拾]{1,5}"
        End Select
        ' The array starts with one empty slot; the first ReDim Preserve to index 0 keeps that
        ' size and fills it, and later ones grow the array one slot at a time.
        Dim regStrs(0) As String
        Dim regStrCount As Integer = 0
        For Each lm As String In leftModi
            ' An empty modifier reduces to optional leading whitespace, so the heading may begin
            ' directly with its number.
            Dim leftRegStr As String = _
             IIf(lm = "", "^\s*", "^\s*" & GetModifierWithSlash(lm) & "\s*")
            For Each rm As String In rightModi
                Dim rightRegStr As String = _
                  IIf(rm = "", "\s*", "\s*" & GetModifierWithSlash(rm) & "\s*")
                ' For example, left "第", right "章;节" and style 6 give
                ' "^\s*第\s*[一二三四五六七八九十零〇]{1,5}\s*章\s*" plus the same pattern ending in 节.
                Dim rs As String = leftRegStr & numStr & rightRegStr
                ' Repeated alternatives such as ";;", which split into three empty strings, would
                ' otherwise produce the same pattern more than once.
                If Not regStrs.Contains(rs) Then
                    ReDim Preserve regStrs(regStrCount)
                    regStrs(regStrCount) = rs
                    regStrCount += 1
                End If
            Next
        Next
        ' Split always yields at least one element, so the result always holds at least one
        ' pattern.
        Return regStrs
    End Function
    ''' <summary>
    ''' A new case-insensitive Regex is built on every call; the pattern's own "^" is the only
    ''' anchor, so trailing text after a match is allowed.
    ''' </summary>
    Private Function IsRegMatch(ByVal str As String, ByVal regStr As String) As Boolean
        Dim rgx As New Regex(regStr, RegexOptions.IgnoreCase)
        If rgx.IsMatch(str) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Range overload: empty range text returns False before any matching. Word range text ends in
    ''' a paragraph mark, which the unanchored end of the patterns tolerates.
    ''' </summary>
    Private Function IsRegMatch(ByVal rng As Word.Range, ByVal regStr As String) As Boolean
        Dim rgx As New Regex(regStr, RegexOptions.IgnoreCase)
        Dim m As String = rng.Text
        If m = "" Then Return False

        If rgx.IsMatch(m) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Only true centring counts; justified, distributed and other alignments return False.
    ''' </summary>
    Private Function IsParaCenterAligned(ByRef para As Word.Paragraph) As Boolean
        If para.Alignment = WdParagraphAlignment.wdAlignParagraphCenter Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' A file counts as an image if System.Drawing can decode it; any exception while loading,
    ''' including a missing file, gives False.
    ''' </summary>
    Private Function IsFileInImageFormat(ByVal fileName As String) As Boolean
        Dim imgFormat As Imaging.ImageFormat
        Try
            ' Using disposes the decoded image at once, so the file is not held open after the
            ' test.
            Using img As System.Drawing.Image = System.Drawing.Image.FromFile(fileName)
                imgFormat = img.RawFormat
            End Using
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "    记录窗体号"
    ''' <summary>
    ''' Rewrites the stored NicId with "1" at index 8. The stored id must be at least 9 characters
    ''' long, or Substring fails; Substring(9) drops the old character at index 8.
    ''' </summary>
    Friend Sub UpdateNicId_()
        Dim nicId As String = mruObj.mruXElem.Element("NicId").Value
        Dim nicId1 As String = nicId.Substring(0, 8)
        Dim nicId2 As String = nicId.Substring(9)
        ' For example, "ABCDEF12l3456" becomes "ABCDEF1213456": the first 8 characters, "1", then
        ' everything after the old ninth character.
        Dim n As String = nicId1 & "1" & nicId2
        UpdateMruXmlFileNicId(n)
    End Sub
    ''' <summary>
    ''' Same splice as UpdateNicId_ but puts the letter "l" at index 8; CalcNicId always puts "1"
    ''' there, so the stored id can no longer equal a computed one.
    ''' </summary>
    Friend Sub UpdateNicId()
        Dim nicId As String = mruObj.mruXElem.Element("NicId").Value
        Dim nicId1 As String = nicId.Substring(0, 8)
        Dim nicId2 As String = nicId.Substring(9)
        Dim n As String = nicId1 & "l" & nicId2
        UpdateMruXmlFileNicId(n)
    End Sub
    ''' <summary>
    ''' Recomputes the id for a trial code and compares it with the stored NicId as whole strings.
    ''' </summary>
    Friend Function CheckNicId4Tc(ByVal tc As String) As Boolean
        Dim nicId As String = mruObj.mruXElem.Element("NicId").Value
        If nicId = CalcNicId4mTc(tc) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Registration-code counterpart of CheckNicId4Tc, using the "R" prefix.
    ''' </summary>
    Private Function CheckNicId4Rc(ByVal rc As String) As Boolean
        Dim nicId As String = mruObj.mruXElem.Element("NicId").Value
        If nicId = CalcNicId4mRc(rc) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The NicId that binds a registration code (or, below, a trial code) to this machine: 32 hex
    ''' digits of the code and the machine name, with "1" at index 8. UpdateNicId puts "l" there,
    ''' after which the stored id no longer matches.
    ''' </summary>
    Friend Function CalcNicId4mRc(ByVal rc As String) As String
        ' The "R" and "T" prefixes give one code string two different ids, so a stored trial id
        ' never passes the registration check, and the reverse.
        Return CalcNicId("R" & rc)
    End Function
    Friend Function CalcNicId4mTc(ByVal tc As String) As String
        Return CalcNicId("T" & tc)
    End Function
    ''' <summary>
    ''' MD5 of the code joined with the machine name, rendered as 32 uppercase hex digits, with
    ''' index 8 forced to "1"; the result stays 32 characters long.
    ''' </summary>
    Private Function CalcNicId(ByVal sn As String) As String
        Dim hash As Byte()
        Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            ' The machine name is part of the hashed text, so renaming the computer changes every
            ' id derived here.
            hash = md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(sn & "|" & Environment.MachineName))
        End Using
        ' BitConverter writes dash-separated byte pairs; removing the dashes leaves two hex digits
        ' for each of the 16 bytes.
        Dim hex As String = BitConverter.ToString(hash).Replace("-", "")
        Return hex.Substring(0, 8) & "1" & hex.Substring(9)
    End Function
    ''' <summary>
    ''' A new registration code for the user to buy: five groups of six capital letters or digits
    ''' joined by dashes. It is worth nothing until it has been paid for and the server knows it.
    ''' </summary>
    Friend Function GenerateRC() As String
        ' 36 symbols: the ten digits and the 26 capital letters.
        Const chars As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim bytes(29) As Byte
        Using rng As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
            rng.GetBytes(bytes)
        End Using
        Dim newRC As String = ""
        ' A dash goes before indices 6, 12, 18 and 24, so the result is 30 symbols plus 4 dashes,
        ' 35 characters in all.
        For i As Integer = 0 To 29
            If i > 0 AndAlso i Mod 6 = 0 Then newRC &= "-"
            ' Each random byte picks a symbol by remainder; a byte of 200 gives 200 mod 36 = 20,
            ' which is "K".
            newRC &= chars(bytes(i) Mod chars.Length)
        Next
        Return newRC
    End Function
    ''' <summary>
    ''' Drops a registration code that failed its check from the mru file, so the registration
    ''' dialog opens without it and offers a code to buy instead.
    ''' </summary>
    Private Sub RegenRC()
        ' The field is cleared before it is written, so the in-memory code and the mru file agree.
        rc = ""
        UpdateMruXmlFileSerialNum(rc)
    End Sub
    ''' <summary>
    ''' FnSBW is "l" once a check has found that the serial number in use here is no valid
    ''' purchase (timerMP, MpWdObj). Such a copy tells the user and ends.
    ''' </summary>
    Private Sub InitPiery()
        ' The mru XML must contain an FnSBW element; Element returns Nothing otherwise, and
        ' reading Value then throws.
        If mruObj.mruXElem.Element("FnSBW").Value = "l" Then
            ' End after the message stops the process at once, without the normal form-closing
            ' sequence.
            ShowMsg4PieryDectected()
            End
        End If
    End Sub
    ''' <summary>
    ''' Starts a fresh check for the add-in. True only when this MainForm holds a licence state
    ''' that an earlier check has granted, which RegTryAddin then keeps.
    ''' </summary>
    Private Function InitWelnetroAddin() As Boolean
        ' Both failure flags are cleared, so a failure recorded by an earlier check does not carry
        ' into this one.
        checkData4PurchFailed = False
        checkData4TrialFailed = False
        ' Any one of the three licence flags is enough for True.
        Return Registered OrElse RegWhileTryIt OrElse TryIt
    End Function
#End Region

End Class
