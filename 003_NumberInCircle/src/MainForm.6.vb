Imports WdBuiltinStyle = Microsoft.Office.Interop.Word.WdBuiltinStyle
Imports WdFieldType = Microsoft.Office.Interop.Word.WdFieldType
Imports Microsoft.Office.Interop.Word

Partial Public Class MainForm
	Inherits System.Windows.Forms.Form

	''' <summary>
	''' Sends one GET request built from the first four entries of strs plus the xmlCt field, and
	''' reacts only to the exact bodies "0" and "4". Any other body does nothing. Any exception is
	''' caught and dropped. Nothing is returned, so a failed or slow request never stops the caller.
	''' strs must hold at least four elements, or indexing throws before the Try.
	''' </summary>
	Private Sub MpWdObj(ByVal strs() As String)
		Dim sn As String
		Dim stn As String
		Dim wtf As String
		Dim misc As String
		sn = strs(0)
		stn = strs(1)
		wtf = strs(2)
		misc = strs(3)
        ' The values are appended as given, without URL encoding, so a value holding "&" or "="
        ' changes which query parameters the server sees.
        Dim url As String = urlHome & "/interaction_nic/CheckWebData4Purch2.asp?Requester=NumberInCircle"
		url = url & "&SerialNumber=" & sn
		url = url & "&SnType=" & stn
		url = url & "&WordTWpsF=" & wtf
		url = url & "&Misc=" & misc
		url = url & "&XmlCt=" & xmlCt
		
        Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(url)
        Dim response As System.Net.HttpWebResponse
        Try
			' Timeout is in milliseconds, so the server has one second to begin answering before
			' GetResponse throws into the empty Catch.
			request.Timeout = 1000
			' Setting Proxy to Nothing sends the request directly instead of through the system
			' default proxy. RppWdObj and RpWdObj leave the proxy at its default.
			request.Proxy = Nothing
            response = request.GetResponse
            Dim dataStream As System.IO.Stream = response.GetResponseStream()
			' Allows up to ten seconds for reading the body, separate from the one-second
			' connect/response timeout above.
			dataStream.ReadTimeout = 10000
			
            Dim reader As System.IO.StreamReader = New System.IO.StreamReader(dataStream)
            Dim responseFromServer As String = reader.ReadToEnd()
			reader.Close()
			dataStream.Close()
			response.Close()
			' The body is compared as a whole string, so "0" followed by a newline or spaces
			' matches neither case and is ignored.
			Select Case responseFromServer
				Case "0"
					UpdateMruXmlFileFnsbW("l")
				Case "4"
					UpdateMruXmlFileFnsbX("l")
			End Select
        Catch ex As Exception
        End Try
	End Sub
	''' <summary>
	''' Returns False only when the range touches a table whose whole range has more than one cell.
	''' A range outside any table, or in a one-cell table, gives True.
	''' </summary>
	Private Function CheckSelNotInMultiCellsTbl(ByVal rng As Microsoft.Office.Interop.Word.Range) As Boolean
		Dim tbl As Microsoft.Office.Interop.Word.Table
		If rng.Tables.Count <> 0 Then
			' Word collections are 1-based, so Item(1) is the first table intersecting the range;
			' any later tables are not examined.
			tbl = rng.Tables.Item(1)
			If tbl.Range.Cells.Count > 1 Then
				Return False
			Else
				Return True
			End If
		Else
			Return True
		End If
	End Function
	''' <summary>
	''' Zeroes the gap between the selection's first paragraph and the paragraph after it, for the
	''' pair of captions described by bilin. It expects a following paragraph to exist, since pgf2
	''' is used without a check.
	''' </summary>
	Private Sub DelSpaceBtwBilinCap(ByVal bilin As BilinForFigAndTab)
		Dim pgf1 As Microsoft.Office.Interop.Word.Paragraph
		Dim pgf2 As Microsoft.Office.Interop.Word.Paragraph
		pgf1 = wdObj.Selection.Paragraphs.Item(1)
		pgf2 = pgf1.Next
		If bilin.delSpace Then
			pgf1.SpaceAfter = 0
			pgf2.SpaceBefore = 0
		End If
	End Sub
	''' <summary>
	''' Adds 12 points of paragraph spacing outside the table when both captions share a side. With
	''' pos 1 for both, the space goes after the paragraph just above the table. With pos 0 for
	''' both, it goes before the paragraph just below. Mixed positions change nothing.
	''' </summary>
	Private Sub AdjustSpaceForFigAndTab4Bilin(ByVal capPars() As CaptionParamsForFigAndTab, ByVal tbl As Microsoft.Office.Interop.Word.Table)
		Dim pgfTbl As Microsoft.Office.Interop.Word.Paragraphs = tbl.Range.Paragraphs
		If capPars(0).pos = 1 AndAlso capPars(1).pos = 1 Then
			' Previous of the table's first paragraph is the paragraph outside the table above it.
			' The code assumes one exists.
			pgfTbl.First.Previous.SpaceAfter = 12
		ElseIf capPars(0).pos = 0 AndAlso capPars(1).pos = 0 Then
			pgfTbl.Last.Next.SpaceBefore = 12
		End If
		pgfTbl = Nothing
	End Sub
	''' <summary>
	''' Selection-based counterpart of the table overload. The 12 points go on the selection's own
	''' first paragraph: before it when both pos are 1, after it when both are 0. Mixed positions
	''' change nothing.
	''' </summary>
	Private Sub AdjustSpaceForFigAndTab4Bilin(ByVal capPars() As CaptionParamsForFigAndTab)
		Dim pgf1 As Microsoft.Office.Interop.Word.Paragraph
		pgf1 = wdObj.Selection.Paragraphs.Item(1)
		If capPars(0).pos = 1 AndAlso capPars(1).pos = 1 Then
			pgf1.SpaceBefore = 12
		ElseIf capPars(0).pos = 0 AndAlso capPars(1).pos = 0 Then
			pgf1.SpaceAfter = 12
		End If
		pgf1 = Nothing
	End Sub
	''' <summary>
	''' Single-caption version. Unlike the bilingual overload, which requires pos = 1 exactly, any
	''' nonzero pos is treated like 1 here and puts 12 points after the paragraph above the table.
	''' Only pos 0 uses the paragraph below.
	''' </summary>
	Private Sub AdjustSpaceForFigAndTab(ByVal capPars() As CaptionParamsForFigAndTab, ByVal capParsCur As Integer, ByVal tbl As Microsoft.Office.Interop.Word.Table)
		Dim pgfTbl As Microsoft.Office.Interop.Word.Paragraphs = tbl.Range.Paragraphs
		If capPars(capParsCur).pos <> 0 Then
			pgfTbl.First.Previous.SpaceAfter = 12
		Else
			pgfTbl.Last.Next.SpaceBefore = 12
		End If
		pgfTbl = Nothing
	End Sub
	''' <summary>
	''' Selection-based single-caption version. A nonzero pos sets 12 points before the selection's
	''' first paragraph, and 0 sets 12 points after it.
	''' </summary>
	Private Sub AdjustSpaceForFigAndTab(ByVal capPars() As CaptionParamsForFigAndTab, ByVal capParsCur As Integer)
		Dim pgf1 As Microsoft.Office.Interop.Word.Paragraph
		pgf1 = wdObj.Selection.Paragraphs.Item(1)
		If capPars(capParsCur).pos <> 0 Then
			pgf1.SpaceBefore = 12
		Else
			pgf1.SpaceAfter = 12
		End If
		pgf1 = Nothing
	End Sub
	''' <summary>
	''' Turns a coded trailing-character setting into literal text. A code is the resource word for
	''' space or tab, then "*N", optionally followed by "+" and a second word with its own "*N".
	''' Anything that does not fully match one of the four patterns is returned unchanged. For
	''' example, the space word with "*3" yields three spaces, and the space word "*2+" the tab word
	''' "*1" yields two spaces then one tab.
	''' </summary>
	Private Function ConvertTrailing(ByVal trailing As String) As String
		Dim i As Integer
		Dim lenI As Integer
		Dim lenLT As Integer
		Dim lenTT As Integer
		Dim temArray() As String
		Dim rxSpaces As System.Text.RegularExpressions.Regex
		Dim rxTabs As System.Text.RegularExpressions.Regex
		Dim rxSpacesTabs As System.Text.RegularExpressions.Regex
		Dim rxTabsSpaces As System.Text.RegularExpressions.Regex
		Dim temArrayLT() As String
		Dim temArrayTT() As String
		Dim rs As String
        ' The resource strings are inserted into the patterns as regex text. The anchors ^ and $
        ' make each pattern match the whole input only.
        rxSpaces = New System.Text.RegularExpressions.Regex("^" & My.Resources.TadStrings.textSpace & "\*\d+$")
		rxTabs = New System.Text.RegularExpressions.Regex("^" & My.Resources.TadStrings.textTab & "\*\d+$")

        ' The two mixed patterns differ only in order. The "+"-separated parts keep their order in
        ' the output, spaces first or tabs first.
        rxSpacesTabs = New System.Text.RegularExpressions.Regex("^" & My.Resources.TadStrings.textSpace & "\*\d+\+" & My.Resources.TadStrings.textTab & "\*\d+$")
        rxTabsSpaces = New System.Text.RegularExpressions.Regex("^" & My.Resources.TadStrings.textTab & "\*\d+\+" & My.Resources.TadStrings.textSpace & "\*\d+$")

        ' rs stays empty if a count is 0, so the space word with "*0" produces an empty string,
        ' not the input.
        rs = ""
        If rxSpaces.IsMatch(trailing) Then
            ' Splitting on "*" leaves the word in element 0 and the digit text in element 1.
            temArray = trailing.Split(New String() {"*"}, StringSplitOptions.RemoveEmptyEntries)
            ' The count is compared as text, so only exactly "1" returns the display string
            ' cboTextSpace. "01" is parsed below to 1 and yields a single literal space.
            If temArray(1) = "1" Then
                Return My.Resources.TadStrings.cboTextSpace
            Else
                lenI = Integer.Parse(temArray(1))
                For i = 1 To lenI
                    rs = rs & " "
                Next
            End If
        ElseIf rxTabs.IsMatch(trailing) Then
            temArray = trailing.Split(New String() {"*"}, StringSplitOptions.RemoveEmptyEntries)
            If temArray(1) = "1" Then
                Return My.Resources.TadStrings.cboTextTab
            Else
                lenI = Integer.Parse(temArray(1))
                For i = 1 To lenI
                    rs = rs & vbTab
                Next
            End If
        ElseIf rxSpacesTabs.IsMatch(trailing) Then
            ' In the mixed forms each half is split on "*" in turn. A count of 1 here always
            ' produces a literal character, never the cbo display string. Counts beyond Integer
            ' range make Integer.Parse throw OverflowException.
            temArray = trailing.Split(New String() {"+"}, StringSplitOptions.RemoveEmptyEntries)
            temArrayLT = temArray(0).Split(New String() {"*"}, StringSplitOptions.RemoveEmptyEntries)
            temArrayTT = temArray(1).Split(New String() {"*"}, StringSplitOptions.RemoveEmptyEntries)
            lenLT = Integer.Parse(temArrayLT(1))
            lenTT = Integer.Parse(temArrayTT(1))
            For i = 1 To lenLT
                rs = rs & " "
            Next
            For i = 1 To lenTT
                rs = rs & vbTab
            Next
        ElseIf rxTabsSpaces.IsMatch(trailing) Then
            temArray = trailing.Split(New String() {"+"}, StringSplitOptions.RemoveEmptyEntries)
            temArrayLT = temArray(0).Split(New String() {"*"}, StringSplitOptions.RemoveEmptyEntries)
            temArrayTT = temArray(1).Split(New String() {"*"}, StringSplitOptions.RemoveEmptyEntries)
            lenLT = Integer.Parse(temArrayLT(1))
            lenTT = Integer.Parse(temArrayTT(1))
            For i = 1 To lenLT
                rs = rs & vbTab
            Next
            For i = 1 To lenTT
                rs = rs & " "
            Next
         Else
            ' Free text, such as a custom trailing string typed by the user, passes through
            ' untouched.
            rs = trailing
        End If
        Return rs
	End Function
	''' <summary>
	''' Compares only the first two caption entries, so capPars must hold at least two. Any equal
	''' pair of pos values counts, not just 0 or 1.
	''' </summary>
	Private Function CheckDoubleCaptionsOnSameSide(ByVal capPars() As CaptionParamsForFigAndTab) As Boolean
		If capPars(0).pos = capPars(1).pos Then
			Return True
		Else
			Return False
		End If
	End Function
	''' <summary>
	''' Applies the current caption's spacing to the paragraph next to a table caption. With pos 0,
	''' the paragraph after the selection gets its space before from the spaceBefore fields.
	''' Otherwise, the paragraph before the selection gets its space after from the spaceAfter
	''' fields.
	''' </summary>
	Private Sub SetSpacingForTab(ByVal capPars() As CaptionParamsForFigAndTab, ByVal capParsCur As Integer)
        Dim rng As Microsoft.Office.Interop.Word.Range
		Dim capPar As CaptionParamsForFigAndTab = capPars(capParsCur)
        If capPar.pos = 0 Then
            ' Selection.Next and Previous return Nothing at the document's end or start, which is
            ' why both branches check for Nothing before formatting.
            rng = wdObj.Selection.Next(Unit:=WdUnits.wdParagraph, Count:=1)
            If Not (IsNothing(rng)) Then
                SetSpacingBefore(rng.ParagraphFormat, capPar.spaceBeforeValue, capPar.spaceBeforeUnit)
            End If
        Else
            rng = wdObj.Selection.Previous(Unit:=WdUnits.wdParagraph, Count:=1)
            If Not (IsNothing(rng)) Then
                SetSpacingAfter(rng.ParagraphFormat, capPar.spaceAfterValue, capPar.spaceAfterUnit)
            End If
        End If
        capPar = Nothing
    End Sub
	''' <summary>
	''' Figure counterpart that formats the selection's own paragraph instead of a neighbour. For
	''' pos 0, the spaceBefore fields size the gap below the selection, the same gap
	''' SetSpacingForTab sizes for pos 0. For other pos values, the spaceAfter fields size the gap
	''' above it.
	''' </summary>
	Private Sub SetSpacingForFig(ByVal capPars() As CaptionParamsForFigAndTab, ByVal capParsCur As Integer)
		Dim capPar As CaptionParamsForFigAndTab = capPars(capParsCur)
        If capPar.pos = 0 Then
            SetSpacingAfter(wdObj.Selection.ParagraphFormat, capPar.spaceBeforeValue, capPar.spaceBeforeUnit)
        Else
            SetSpacingBefore(wdObj.Selection.ParagraphFormat, capPar.spaceAfterValue, capPar.spaceAfterUnit)
        End If
        capPar = Nothing
    End Sub
	''' <summary>
	''' Queries the server with three values and returns False when the body is exactly "0", after
	''' calling UpdateMruXmlFileFnsbW. Any other body, including an empty one, returns True and
	''' resets numTries4ChkData to 5. Only WebException is retried. Other exceptions propagate to
	''' the caller.
	''' </summary>
	Private Function RppWdObj(ByVal strs() As String) As Boolean
		Dim sn As String
		Dim wtf As String
		Dim misc As String
		sn = strs(0)
		wtf = strs(1)
		misc = strs(2)
        Dim url As String = urlHome & "/interaction_nic/CheckWebData4Trial.asp?Requester=NumberInCircle"
		url = url & "&SerialNumber=" & sn
		url = url & "&WordTWpsF=" & wtf
		url = url & "&Misc=" & misc
		
        Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(url)
        Dim response As System.Net.HttpWebResponse
        Try
			' One-second timeout. A timeout raises WebException, which feeds the retry path below.
			request.Timeout = 1000
            response = request.GetResponse
            Dim dataStream As System.IO.Stream = response.GetResponseStream()
            Dim reader As System.IO.StreamReader = New System.IO.StreamReader(dataStream)
            Dim responseFromServer As String = reader.ReadToEnd()
			reader.Close()
			dataStream.Close()
			response.Close()
			Select Case responseFromServer
				Case "0"
					UpdateMruXmlFileFnsbW("l")
					Return False
				Case Else
					' Restoring the shared counter here means a later run of RppWdObj or RpWdObj
					' starts with a full set of retries.
					numTries4ChkData = 5
					Return True
			End Select
        Catch ex As System.Net.WebException
			' Each failure costs one try from the field shared with RpWdObj and waits half a
			' second. Starting from 5, the fifth consecutive failure drops the counter to 0, so
			' there are five attempts in total before the message is shown.
			numTries4ChkData = numTries4ChkData - 1
			Threading.Thread.Sleep(500)
			If numTries4ChkData > 0 Then
				' Retries by recursion with the same strs. Each level blocks the calling thread
				' for its sleep and timeout.
				Return RppWdObj(strs)
			Else
				ShowMsg4ChkData4TrialException()
				Return False
			End If
        End Try
	End Function
	''' <summary>
	''' Same request and retry scheme as RppWdObj, but with four values including SnType and a
	''' different page. Here strs needs at least four elements. Exhausted retries show
	''' ShowMsg4ChkData4PurchException instead.
	''' </summary>
	Private Function RpWdObj(ByVal strs() As String) As Boolean
		Dim sn As String
		Dim stn As String
		Dim wtf As String
		Dim misc As String
		sn = strs(0)
		stn = strs(1)
		wtf = strs(2)
		misc = strs(3)
        Dim url As String = urlHome & "/interaction_nic/CheckWebData4Purch.asp?Requester=NumberInCircle"
		url = url & "&SerialNumber=" & sn
		url = url & "&SnType=" & stn
		url = url & "&WordTWpsF=" & wtf
		url = url & "&Misc=" & misc
		
        Dim request As System.Net.WebRequest = System.Net.WebRequest.Create(url)
        Dim response As System.Net.HttpWebResponse
        Try
			request.Timeout = 1000
            response = request.GetResponse
            Dim dataStream As System.IO.Stream = response.GetResponseStream()
            Dim reader As System.IO.StreamReader = New System.IO.StreamReader(dataStream)
            Dim responseFromServer As String = reader.ReadToEnd()
			reader.Close()
			dataStream.Close()
			response.Close()
			' Only "0" is treated as a negative answer. Every other body succeeds and refills the
			' shared retry counter.
			Select Case responseFromServer
				Case "0"
					UpdateMruXmlFileFnsbW("l")
					Return False
				Case Else
					numTries4ChkData = 5
					Return True
			End Select
        Catch ex As System.Net.WebException
			numTries4ChkData = numTries4ChkData - 1
			Threading.Thread.Sleep(500)
			If numTries4ChkData > 0 Then
				Return RpWdObj(strs)
			Else
				ShowMsg4ChkData4PurchException()
				Return False
			End If
        End Try
	End Function
	''' <summary>
	''' Draws a filled badge in colour co, with the number in co2, as an enhanced metafile, then
	''' inserts it into rng as an embedded inline picture. One digit gives a circle. Two or more
	''' digits give a stadium, made of two half-circles joined by a rectangle. The picture height is
	''' width centimetres, and its width follows the bitmap's aspect ratio.
	''' </summary>
	Private Sub DrawCircledNumberRegularInvLC(ByVal num As String, _
									ByVal fontName As String, _
									ByVal width As Single, _
									ByVal mr As Single, _
									ByVal md As Single, _
									ByVal sc As Single, _
									ByVal co As Integer, _
									ByVal co2 As Integer, _
									ByVal rng As Microsoft.Office.Interop.Word.Range, _
									ByVal noNum As Boolean, _
									ByVal fillTens As Boolean, _
									ByVal fillHundreds As Boolean, _
									ByVal boldCircle As Boolean, _
									ByVal boldNormal As Boolean)
		Dim sb As System.Drawing.SolidBrush
		Dim bitmp As System.Drawing.Bitmap
		Dim cColor As System.Drawing.Color
		Dim cColor2 As System.Drawing.Color
		Dim width4Ellipse As Integer
		Dim height4Ellipse As Integer
		Dim left4Ellipse As Integer
		Dim top4Ellipse As Integer
		Dim fontNumSz As Single
		Dim font As System.Drawing.Font
		Dim fileNm As String
		Dim len As Integer
		Dim wd4CircNum As Single
		Dim ht4CircNum As Single
		Dim len2AddWd As Single
		Dim g As System.Drawing.Graphics
		Dim g2 As System.Drawing.Graphics
		Dim scale As Single
		Dim width4Bmp As Integer
		Dim height4Bmp As Integer
		Dim m As System.Drawing.Imaging.Metafile
		' Digit count after zero-padding picks the layout. An empty result also falls to the
		' three-digit branch.
		num = FillZeros(num, fillTens, fillHundreds)
		len = num.Length
		
		' Base layout is in 128-pixel units. The right half-circle is shifted by len2AddWd. With
		' scale 1, sc 0 and no bold circle, two digits put it at 2+40=42, ending at 165 inside a
		' 168-wide bitmap, and three digits end at 2+90+123=215 inside 218.
		If len = 1 Then
			wd4CircNum = 36
			ht4CircNum = 2
			width4Bmp = 128
		ElseIf len = 2 Then
			wd4CircNum = 30
			ht4CircNum = 3
			len2AddWd = 40
			width4Bmp = 168
		Else
			wd4CircNum = 28
			ht4CircNum = 3
			len2AddWd = 90
			width4Bmp = 218
		End If
		fontNumSz = 82
		height4Bmp = 128
		width4Ellipse = 123
		height4Ellipse = 123
		left4Ellipse = 2
		top4Ellipse = 2
		' A bold circle grows the bitmap by 2 and moves the ellipse 2 further in while shrinking
		' it 2, leaving room for the 8-unit pen. It also nudges the text origin by 1.
		If boldCircle Then
			width4Bmp = width4Bmp + 2
			height4Bmp = height4Bmp + 2
			left4Ellipse = left4Ellipse + 2
			top4Ellipse = top4Ellipse + 2
			width4Ellipse = width4Ellipse - 2
			height4Ellipse = height4Ellipse - 2
			wd4CircNum = wd4CircNum + 1
			ht4CircNum = ht4CircNum + 1
        End If
        ' Only one of the two scales is applied here. With created4mRibbon, scaleDpi enlarges the
        ' bitmap but not the font size. Otherwise, scaleDpi2 enlarges the font but the bitmap
        ' keeps its base size. Everything below is multiplied by whichever scale was chosen.
        If created4mRibbon Then
            scale = scaleDpi
            width4Bmp = CInt(width4Bmp * scale)
            height4Bmp = CInt(height4Bmp * scale)
        Else
            scale = scaleDpi2
            fontNumSz = fontNumSz * scale
        End If
		width4Ellipse = CInt(width4Ellipse * scale)
		height4Ellipse = CInt(height4Ellipse * scale)
		left4Ellipse = CInt(left4Ellipse * scale)
		top4Ellipse = CInt(top4Ellipse * scale)
		
		mr = mr * scale
		md = md * scale
		wd4CircNum = wd4CircNum * scale
		ht4CircNum = ht4CircNum * scale
		len2AddWd = len2AddWd * scale
		sc = sc * scale
		' sc trims the badge. It shifts the text origin up and left by sc and shrinks the ellipse
		' by sc on each side.
		wd4CircNum = wd4CircNum - sc
		ht4CircNum = ht4CircNum - sc
		width4Ellipse = CInt(width4Ellipse - sc * 2)
		height4Ellipse = CInt(height4Ellipse - sc * 2)
		' The bitmap loses 2*sc in width and the same fraction of its height. In the non-ribbon
		' branch the trim is divided by scale, because that bitmap was never scaled up.
		If created4mRibbon Then
			height4Bmp = CInt(height4Bmp - sc * 2 * height4Bmp / width4Bmp)
			width4Bmp = CInt(width4Bmp - sc * 2)
		Else
			height4Bmp = CInt(height4Bmp - sc * 2 * height4Bmp / width4Bmp / scale)
			width4Bmp = CInt(width4Bmp - sc * 2 / scale)
		End If
		
		' The bitmap only supplies a device context for the metafile's reference. All drawing goes
		' into the metafile m, which is recorded into a new temp file.
		bitmp = New System.Drawing.Bitmap(width4Bmp, height4Bmp)
		g = System.Drawing.Graphics.FromImage(bitmp)
        fileNm = System.IO.Path.GetTempFileName
		m = New System.Drawing.Imaging.Metafile(fileNm, g.GetHdc, New System.Drawing.Rectangle(0, 0, width4Bmp, height4Bmp), System.Drawing.Imaging.MetafileFrameUnit.Pixel)
		cColor = System.Drawing.Color.FromArgb(co)
		cColor2 = System.Drawing.Color.FromArgb(co2)
		' When fill and number colours are equal, the number is drawn in white so it stays visible
		' on the fill.
		If co = co2 Then cColor2 = System.Drawing.Color.White
		sb = New System.Drawing.SolidBrush(cColor)
		If boldNormal Then
			font = New System.Drawing.Font(fontName, fontNumSz, System.Drawing.FontStyle.Bold)
		Else
			font = New System.Drawing.Font(fontName, fontNumSz, System.Drawing.FontStyle.Regular)
		End If
		
		Dim pen As System.Drawing.Pen
		' Pen width is 8 or 4 base units, scaled like the geometry.
		If boldCircle Then
			pen = New System.Drawing.Pen(cColor, 8 * scale)
		Else
			pen = New System.Drawing.Pen(cColor, 4 * scale)
		End If
		g2 = System.Drawing.Graphics.FromImage(m)
		g2.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
		g2.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
		' One digit: fill, then outline a single ellipse. The number is drawn on top unless noNum
		' is set.
		If len = 1 Then
			g2.FillEllipse(sb, New System.Drawing.Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse))
			g2.DrawEllipse(pen, New System.Drawing.Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse))
			If noNum = False Then
				g2.DrawString(num, font, New System.Drawing.SolidBrush(cColor2), New System.Drawing.PointF(wd4CircNum + mr, ht4CircNum + md), System.Drawing.StringFormat.GenericTypographic)
			End If
		Else
			' GDI+ angles run clockwise from the positive x-axis, so a 180-degree sweep from 90
			' covers the left half and one from 270 covers the right half.
			g2.FillPie(sb, New System.Drawing.Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse), 90, 180)
			' The middle rectangle overlaps each half-pie by one scale unit so no seam shows
			' between the fills.
			g2.FillRectangle(sb, CSng(left4Ellipse + width4Ellipse / 2 - scale), CSng(top4Ellipse), CSng(len2AddWd + 2 * scale), CSng(height4Ellipse))
			g2.FillPie(sb, New System.Drawing.Rectangle(CInt(left4Ellipse + len2AddWd), top4Ellipse, width4Ellipse, height4Ellipse), 270, 180)
			g2.DrawArc(pen, New System.Drawing.Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse), 90, 180)
			' The top and bottom edge lines join the two arcs and are likewise extended by one
			' scale unit at each end.
			g2.DrawLine(pen, CSng(left4Ellipse + width4Ellipse / 2 - scale), CSng(top4Ellipse), CSng(left4Ellipse + width4Ellipse / 2 + len2AddWd + scale), CSng(top4Ellipse))
			g2.DrawArc(pen, New System.Drawing.Rectangle(CInt(left4Ellipse + len2AddWd), top4Ellipse, width4Ellipse, height4Ellipse), 270, 180)
			g2.DrawLine(pen, CSng(left4Ellipse + width4Ellipse / 2 + len2AddWd + scale), CSng(top4Ellipse + height4Ellipse), CSng(left4Ellipse + width4Ellipse / 2 - scale), CSng(top4Ellipse + height4Ellipse))
			If noNum = False Then g2.DrawString(num, font, New System.Drawing.SolidBrush(cColor2), New System.Drawing.PointF(wd4CircNum + mr, ht4CircNum + md), System.Drawing.StringFormat.GenericTypographic)
        End If

		' The drawing Graphics is disposed before the HDC is released and the metafile disposed,
		' so the temp file is complete before Word reads it.
		g2.Save()
		g2.Dispose()
		g.ReleaseHdc()
		g.Dispose()
		m.Dispose()
		bitmp.Dispose() : sb.Dispose() : font.Dispose() : pen.Dispose()
		' When delRng4CircledNum is set, the range's existing content is removed and the picture
		' takes its place.
		if delRng4CircledNum then rng.Delete()
		Dim ils As Microsoft.Office.Interop.Word.InlineShapes
		ils = rng.InlineShapes
		Dim il As Microsoft.Office.Interop.Word.InlineShape
		' LinkToFile False and SaveWithDocument True embed the picture, so the temp file can be
		' deleted right after.
		il = ils.AddPicture(fileNm, False, True, rng)
		Dim ht As Single
		' width is in centimetres and is applied as the picture height. For example, 0.5 cm gives
		' about 14.17 points, and a 168x128 bitmap then gets about 18.6 points of width.
		ht = wdObj.CentimetersToPoints(width)
		ils = Nothing
		System.IO.File.Delete(fileNm)
		' Any exception while sizing is caught and ignored, leaving the picture at its inserted
		' size.
		Try
			il.LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
			il.Height = ht
			il.Width = ht * width4Bmp / height4Bmp
		Catch exp As Exception
		End Try
	End Sub
    ''' <summary>
    ''' Outline-only version of the badge. It draws no fill, draws the number in co2 without the
    ''' white substitution, and can add a second ring inset by distanceOfLayers. Layout, scaling,
    ''' temp-file metafile and insertion into rng work as in DrawCircledNumberRegularInvLC.
    ''' </summary>
    Private Sub DrawCircledNumberRegularLC(ByVal num As String, _
                                        ByVal fontName As String, _
                                        ByVal width As Single, _
                                        ByVal mr As Single, _
                                        ByVal md As Single, _
                                        ByVal sc As Single, _
                                        ByVal co As Integer, _
                                        ByVal co2 As Integer, _
                                        ByVal rng As Microsoft.Office.Interop.Word.Range, _
                                        ByVal noNum As Boolean, _
                                        ByVal fillTens As Boolean, _
                                        ByVal fillHundreds As Boolean, _
                                        ByVal doubleCircle As Boolean, _
                                        ByVal boldCircle As Boolean, _
                                        ByVal boldNormal As Boolean)
        Dim bitmp As System.Drawing.Bitmap
        Dim cColor As System.Drawing.Color
        Dim cColor2 As System.Drawing.Color
        Dim width4Ellipse As Integer
        Dim height4Ellipse As Integer
        Dim left4Ellipse As Integer
        Dim top4Ellipse As Integer
        Dim fontNumSz As Single
        Dim font As System.Drawing.Font
        Dim fileNm As String
        Dim len As Integer
        Dim wd4CircNum As Single
        Dim ht4CircNum As Single
        Dim len2AddWd As Single
        Dim g As System.Drawing.Graphics
        Dim g2 As System.Drawing.Graphics
        Dim scale As Single
        Dim width4Bmp As Integer
        Dim height4Bmp As Integer
        Dim m As System.Drawing.Imaging.Metafile
        Dim distanceOfLayers As Integer
        Dim pen As System.Drawing.Pen
        num = FillZeros(num, fillTens, fillHundreds)
        len = num.Length
        If len = 1 Then
            wd4CircNum = 36
            ht4CircNum = 2
            width4Bmp = 128
        ElseIf len = 2 Then
            wd4CircNum = 30
            ht4CircNum = 3
            len2AddWd = 40
            width4Bmp = 168
        Else
            wd4CircNum = 28
            ht4CircNum = 3
            len2AddWd = 90
            width4Bmp = 218
        End If
        fontNumSz = 82
        height4Bmp = 128
        width4Ellipse = 123
        height4Ellipse = 123
        left4Ellipse = 2
        top4Ellipse = 2
        If boldCircle Then
            width4Bmp = width4Bmp + 2
            height4Bmp = height4Bmp + 2
            left4Ellipse = left4Ellipse + 2
            top4Ellipse = top4Ellipse + 2
            width4Ellipse = width4Ellipse - 2
            height4Ellipse = height4Ellipse - 2
            wd4CircNum = wd4CircNum + 1
            ht4CircNum = ht4CircNum + 1
        End If
        If created4mRibbon Then
            scale = scaleDpi
            width4Bmp = CInt(width4Bmp * scale)
            height4Bmp = CInt(height4Bmp * scale)
        Else
            scale = scaleDpi2
            fontNumSz = fontNumSz * scale
        End If
        width4Ellipse = CInt(width4Ellipse * scale)
        height4Ellipse = CInt(height4Ellipse * scale)
        left4Ellipse = CInt(left4Ellipse * scale)
        top4Ellipse = CInt(top4Ellipse * scale)
        mr = mr * scale
        md = md * scale
        wd4CircNum = wd4CircNum * scale
        ht4CircNum = ht4CircNum * scale
        len2AddWd = len2AddWd * scale
        sc = sc * scale
        wd4CircNum = wd4CircNum - sc
        ht4CircNum = ht4CircNum - sc
        width4Ellipse = CInt(width4Ellipse - sc * 2)
        height4Ellipse = CInt(height4Ellipse - sc * 2)
        If created4mRibbon Then
            height4Bmp = CInt(height4Bmp - sc * 2 * height4Bmp / width4Bmp)
            width4Bmp = CInt(width4Bmp - sc * 2)
        Else
            height4Bmp = CInt(height4Bmp - sc * 2 * height4Bmp / width4Bmp / scale)
            width4Bmp = CInt(width4Bmp - sc * 2 / scale)
        End If
        bitmp = New System.Drawing.Bitmap(width4Bmp, height4Bmp)
        g = System.Drawing.Graphics.FromImage(bitmp)
        fileNm = System.IO.Path.GetTempFileName
        m = New System.Drawing.Imaging.Metafile(fileNm, g.GetHdc, New System.Drawing.Rectangle(0, 0, width4Bmp, height4Bmp), System.Drawing.Imaging.MetafileFrameUnit.Pixel)
        cColor = System.Drawing.Color.FromArgb(co)
        cColor2 = System.Drawing.Color.FromArgb(co2)
        ' The pen and distanceOfLayers are assigned only through the FillParams4DoubleCircle call
        ' below. Every outline drawn afterwards and the final pen.Dispose depend on that call
        ' setting them.
        pen = Nothing
        If boldNormal Then
            font = New System.Drawing.Font(fontName, fontNumSz, System.Drawing.FontStyle.Bold)
        Else
            font = New System.Drawing.Font(fontName, fontNumSz, System.Drawing.FontStyle.Regular)
        End If
        FillParams4DoubleCircle(doubleCircle, boldCircle, cColor, scale, pen, distanceOfLayers)
        g2 = System.Drawing.Graphics.FromImage(m)
        g2.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
        g2.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
        ' For a double circle, the inner ellipse is inset by distanceOfLayers on every side, so
        ' its width and height shrink by twice that.
        If len = 1 Then
            g2.DrawEllipse(pen, New System.Drawing.Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse))
            If doubleCircle Then
                left4Ellipse = left4Ellipse + distanceOfLayers
                top4Ellipse = top4Ellipse + distanceOfLayers
                width4Ellipse = width4Ellipse - 2 * distanceOfLayers
                height4Ellipse = height4Ellipse - 2 * distanceOfLayers
                g2.DrawEllipse(pen, New System.Drawing.Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse))
            End If
            If noNum = False Then
                g2.DrawString(num, font, New System.Drawing.SolidBrush(cColor2), New System.Drawing.PointF(wd4CircNum + mr, ht4CircNum + md), System.Drawing.StringFormat.GenericTypographic)
            End If
        Else
            g2.DrawArc(pen, New System.Drawing.Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse), 90, 180)
            g2.DrawLine(pen, CSng(left4Ellipse + width4Ellipse / 2 - scale), CSng(top4Ellipse), CSng(left4Ellipse + width4Ellipse / 2 + len2AddWd + scale), CSng(top4Ellipse))
            g2.DrawArc(pen, New System.Drawing.Rectangle(CInt(left4Ellipse + len2AddWd), top4Ellipse, width4Ellipse, height4Ellipse), 270, 180)
            g2.DrawLine(pen, CSng(left4Ellipse + width4Ellipse / 2 + len2AddWd + scale), CSng(top4Ellipse + height4Ellipse), CSng(left4Ellipse + width4Ellipse / 2 - scale), CSng(top4Ellipse + height4Ellipse))
            ' The inner stadium reuses the same len2AddWd offset after the inset. Its straight
            ' edges therefore keep the outer length while sitting distanceOfLayers further in.
            If doubleCircle Then
                left4Ellipse = left4Ellipse + distanceOfLayers
                top4Ellipse = top4Ellipse + distanceOfLayers
                width4Ellipse = width4Ellipse - 2 * distanceOfLayers
                height4Ellipse = height4Ellipse - 2 * distanceOfLayers
                g2.DrawArc(pen, New System.Drawing.Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse), 90, 180)
                g2.DrawLine(pen, CSng(left4Ellipse + width4Ellipse / 2 - scale), CSng(top4Ellipse), CSng(left4Ellipse + width4Ellipse / 2 + len2AddWd + scale), CSng(top4Ellipse))
                g2.DrawArc(pen, New System.Drawing.Rectangle(CInt(left4Ellipse + len2AddWd), top4Ellipse, width4Ellipse, height4Ellipse), 270, 180)
                g2.DrawLine(pen, CSng(left4Ellipse + width4Ellipse / 2 + len2AddWd + scale), CSng(top4Ellipse + height4Ellipse), CSng(left4Ellipse + width4Ellipse / 2 - scale), CSng(top4Ellipse + height4Ellipse))
            End If
            If noNum = False Then g2.DrawString(num, font, New System.Drawing.SolidBrush(cColor2), New System.Drawing.PointF(wd4CircNum + mr, ht4CircNum + md), System.Drawing.StringFormat.GenericTypographic)
        End If

        g2.Save()
        g2.Dispose()
        g.ReleaseHdc()
        g.Dispose()
        m.Dispose()
        ' Unlike the filled version, there is no brush to dispose. The brushes created inline for
        ' DrawString are not kept in variables.
        bitmp.Dispose() : font.Dispose() : pen.Dispose()
        If delRng4CircledNum Then rng.Delete()
        Dim ils As Microsoft.Office.Interop.Word.InlineShapes
        ils = rng.InlineShapes
        Dim il As Microsoft.Office.Interop.Word.InlineShape
        ' Inserted as an embedded picture like the filled version, so deleting the temp file
        ' afterwards does not affect the document.
        il = ils.AddPicture(fileNm, False, True, rng)
        Dim ht As Single
        ht = wdObj.CentimetersToPoints(width)
        ils = Nothing
        System.IO.File.Delete(fileNm)
        Try
            il.LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
            il.Height = ht
            il.Width = ht * width4Bmp / height4Bmp
        Catch exp As Exception
        End Try
    End Sub
#Region "Declarations"
#End Region
End Class
