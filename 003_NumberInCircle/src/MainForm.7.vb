' Builds circled-number pictures for Word. Each of the three routines that take a Word range lays
' out a circle, or a rounded frame for several digits, records it through GDI+ into a metafile in
' a temporary file, inserts that file as an inline picture at the range and then deletes the file.
' Geometry starts from fixed sizes for a 128-pixel frame and is enlarged for a bold outline. It is
' then multiplied by scaleDpi when created4mRibbon is True or by scaleDpi2 otherwise, and finally
' trimmed by sc. The superscript routines use a 256-pixel-tall canvas whose frame sits low or high
' according to superScriptLoc. DrawDigitsSS and its UpdateParams helpers compute font size and
' position for horizontally squeezed superscript digits, repeating the same scale-then-trim order.
Option Explicit On
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Draws a filled frame on a canvas twice as tall as the frame, for superscript use, with the
    ''' digits in c2 over a fill in c1. The number is drawn directly with DrawString, with no
    ''' horizontal squeezing.
    ''' </summary>
    Private Sub DrawCircledNumberSuperScriptInvLC(num As String, fontName As String, width As Single, mr As Single, md As Single, sc As Single, co As Integer, co2 As Integer, rng As Word.Range, noNum As Boolean,
                                                  fillTens As Boolean, fillHundreds As Boolean, boldCircle As Boolean, boldNormal As Boolean, superScriptLoc As Integer)

        ' The padded string's length, not the original one, picks the layout below, so padding can
        ' move a single digit into the wider frame.
        num = FillZeros(num, fillTens, fillHundreds)
        Dim width4Bmp As Integer

        Dim left4Num As Single
        Dim top4Num As Single
        Dim len2AddWd As Single

        ' Canvas width is 128 plus len2AddWd, the straight section between the two half circles: 168 for
        ' two digits, 218 for three. Any other length uses the three-digit layout.
        Dim len As Integer = num.Length
        If len = 1 Then
            left4Num = 36
            top4Num = IIf(superScriptLoc = 0, 46, 18)
            width4Bmp = 128
        ElseIf len = 2 Then
            left4Num = 30
            top4Num = IIf(superScriptLoc = 0, 46, 18)
            len2AddWd = 40
            width4Bmp = 168
        Else
            left4Num = 28
            top4Num = IIf(superScriptLoc = 0, 46, 18)
            len2AddWd = 90
            width4Bmp = 218
        End If

        Dim fontNumSz As Single = 82
        Dim height4Bmp As Integer = 256

        Dim width4Ellipse As Integer = 123
        Dim height4Ellipse As Integer = 123

        Dim left4Ellipse As Integer = 2
        ' top4Ellipse and top4Num share the same value, so the number moves with the frame. superScriptLoc 0
        ' puts the frame lower in the 256-tall canvas; any other value puts it higher.
        Dim top4Ellipse As Integer = IIf(superScriptLoc = 0, 46, 18)

        ' A bold outline uses a pen twice as wide. The canvas therefore grows by 2 and the frame
        ' moves 2 in and shrinks by 2, which keeps the wider stroke inside the canvas. The number
        ' moves by 1 along with the frame.
        If boldCircle Then
            width4Bmp = width4Bmp + 2
            height4Bmp = height4Bmp + 2
            left4Ellipse = left4Ellipse + 2
            top4Ellipse = top4Ellipse + 2
            width4Ellipse = width4Ellipse - 2
            height4Ellipse = height4Ellipse - 2

            left4Num = left4Num + 1
            top4Num = top4Num + 1
        End If

        Dim scale As Single
        ' In the created4mRibbon case the canvas is enlarged by scale and the font keeps its size.
        ' Otherwise the canvas keeps its size and the font is enlarged. Frame positions and sizes
        ' are scaled in both cases.
        If created4mRibbon Then
            scale = scaleDpi
            ' width4Bmp and height4Bmp are Integer, so the scaled values are rounded to whole pixels.
            width4Bmp = width4Bmp * scale
            height4Bmp = height4Bmp * scale
        Else
            scale = scaleDpi2
            fontNumSz = fontNumSz * scale
        End If
        ' The ellipse values are Integer, so each product is rounded. Example: scale 1.25 turns
        ' width 123 into 153.75, which is stored as 154.
        width4Ellipse = width4Ellipse * scale
        height4Ellipse = height4Ellipse * scale
        left4Ellipse = left4Ellipse * scale
        top4Ellipse = top4Ellipse * scale

        mr = mr * scale
        md = md * scale
        left4Num = left4Num * scale
        top4Num = top4Num * scale
        len2AddWd = len2AddWd * scale
        ' sc is scaled as well, so the trim below is in the same units as the scaled frame and
        ' number position.
        sc = sc * scale

        ' The number moves up and left by sc. The frame keeps its origin but loses 2*sc of width
        ' and height.
        left4Num = left4Num - sc
        top4Num = top4Num - sc
        width4Ellipse = width4Ellipse - sc * 2
        height4Ellipse = height4Ellipse - sc * 2
        If created4mRibbon Then
            ' Height shrinks in proportion to the width trim so the canvas keeps its ratio, and it
            ' must read width4Bmp before width4Bmp is trimmed on the next line. Example: scale 1.5 and sc 2 give
            ' sc 3, width4Bmp 192 and height4Bmp 384; height4Bmp drops by 3*2*384/192 = 12 to 372, then width4Bmp drops to
            ' 186.
            height4Bmp = height4Bmp - sc * 2 * height4Bmp / width4Bmp
            width4Bmp = width4Bmp - sc * 2
        Else
            ' Here width4Bmp and height4Bmp were never scaled, so sc is divided by scale to trim them in
            ' unscaled units. height4Bmp is again computed from the untrimmed width4Bmp.
            height4Bmp = height4Bmp - sc * 2 * height4Bmp / width4Bmp / scale
            width4Bmp = width4Bmp - sc * 2 / scale
        End If

        ' The bitmap only supplies a reference device context for the metafile. All shapes are
        ' recorded through g, not drawn onto the bitmap.
        Dim bitmap As New Bitmap(width4Bmp, height4Bmp)
        Dim gBmp As Graphics = Graphics.FromImage(bitmap)

        ' GetTempFileName creates an empty file that the metafile then writes to. The same path is
        ' later handed to Word.
        Dim tempFile As String = IO.Path.GetTempFileName()
        Dim metafile As New Imaging.Metafile(tempFile, gBmp.GetHdc, New Rectangle(0, 0, width4Bmp, height4Bmp), Imaging.MetafileFrameUnit.Pixel)
        Dim c1 As Color = Color.FromArgb(co)
        Dim c2 As Color = Color.FromArgb(co2)
        ' Equal colours would hide the digits in the fill, so the text falls back to white.
        If co = co2 Then c2 = Color.White
        Dim brush As New SolidBrush(c1)
        Dim mFont As Font
        If boldNormal Then
            mFont = New Font(fontName, fontNumSz, FontStyle.Bold)
        Else
            mFont = New Font(fontName, fontNumSz, FontStyle.Regular)
        End If
        Dim myPen As Pen
        If boldCircle Then
            ' Pen width follows scale: 8 or 4 units at scale 1.
            myPen = New Pen(c1, 8 * scale)
        Else
            myPen = New Pen(c1, 4 * scale)
        End If
        Dim g As Graphics = Graphics.FromImage(metafile)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

        If len = 1 Then
            g.FillEllipse(brush, New Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse))
            g.DrawEllipse(myPen, New Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse))
            ' The digits start at the trimmed number position plus the caller's offsets mr and md,
            ' which are both already scaled.
            If noNum = False Then g.DrawString(num, mFont, New SolidBrush(c2), New PointF(left4Num + mr, top4Num + md), StringFormat.GenericTypographic)
        Else
            ' Two or more digits give a rounded frame made of a left half ellipse, a middle
            ' rectangle and a right half ellipse shifted by len2AddWd.
            g.FillPie(brush, New Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse), 90, 180)
            ' The middle rectangle starts one scale unit left of the left half ellipse's centre
            ' and spans len2AddWd plus two units, so it overlaps both pies. Example for two digits
            ' at scale 1 with sc 0: x = 2 + 61.5 - 1 = 62.5 and width 42. The right pie is centred
            ' at 103.5, and the rectangle ends at 104.5.
            g.FillRectangle(brush, CSng(left4Ellipse + width4Ellipse / 2 - scale), top4Ellipse, len2AddWd + 2 * scale, height4Ellipse)
            g.FillPie(brush, New Rectangle(left4Ellipse + len2AddWd, top4Ellipse, width4Ellipse, height4Ellipse), 270, 180)

            g.DrawArc(myPen, New Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse), 90, 180)
            ' The straight top and bottom edges run between the centres of the two half ellipses,
            ' reaching one scale unit past each so the strokes overlap the arcs.
            g.DrawLine(myPen, CSng(left4Ellipse + width4Ellipse / 2 - scale), top4Ellipse, CSng(left4Ellipse + width4Ellipse / 2 + len2AddWd + scale), top4Ellipse)
            g.DrawArc(myPen, New Rectangle(left4Ellipse + len2AddWd, top4Ellipse, width4Ellipse, height4Ellipse), 270, 180)
            g.DrawLine(myPen, CSng(left4Ellipse + width4Ellipse / 2 + len2AddWd + scale), top4Ellipse + height4Ellipse, CSng(left4Ellipse + width4Ellipse / 2 - scale), top4Ellipse + height4Ellipse)

            If noNum = False Then g.DrawString(num, mFont, New SolidBrush(c2), New PointF(left4Num + mr, top4Num + md), StringFormat.GenericTypographic)
        End If

        ' g must be disposed before ReleaseHdc and before the metafile is disposed. That order
        ' finishes the recording and closes the file before Word reads it.
        g.Save()
        g.Dispose()
        gBmp.ReleaseHdc()
        gBmp.Dispose()
        metafile.Dispose()
        bitmap.Dispose() : brush.Dispose() : mFont.Dispose() : myPen.Dispose()

        ' delRng4CircledNum decides whether the range's current content is removed before the
        ' picture goes into it.
        If delRng4CircledNum Then rng.Delete()

        Dim ips As Word.InlineShapes = rng.InlineShapes
        ' With LinkToFile False and SaveWithDocument True the picture is embedded, so the
        ' temporary file can be deleted right after insertion.
        Dim ip As Word.InlineShape = ips.AddPicture(tempFile, False, True, rng)
        ' The canvas is about twice as tall as the frame, so doubling width makes the frame itself
        ' come out roughly width centimetres tall.
        Dim picHeight As Single = wdObj.CentimetersToPoints(width * 2)

        ips = Nothing
        IO.File.Delete(tempFile)
        Try
            ip.LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
            ip.Height = picHeight
            ' The width follows the ratio of the final, trimmed canvas. Any exception while sizing
            ' is swallowed, and the picture then keeps the size Word gave it.
            ip.Width = picHeight * width4Bmp / height4Bmp
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Outline-only counterpart of DrawCircledNumberSuperScriptInvLC. It uses the same layout,
    ''' scaling and sizing but draws no fill. When doubleCircle is True it adds a second ring inside
    ''' the first.
    ''' </summary>
    Private Sub DrawCircledNumberSuperScriptLC(num As String, fontName As String, width As Single, mr As Single, md As Single, sc As Single, co As Integer, co2 As Integer, rng As Word.Range, noNum As Boolean,
                                               fillTens As Boolean, fillHundreds As Boolean, doubleCircle As Boolean, boldCircle As Boolean, boldNormal As Boolean, superScriptLoc As Integer)

        num = FillZeros(num, fillTens, fillHundreds)
        Dim width4Bmp As Integer
        Dim left4Num As Single
        Dim top4Num As Single
        Dim len2AddWd As Single

        Dim len As Integer = num.Length
        If len = 1 Then
            left4Num = 36
            top4Num = IIf(superScriptLoc = 0, 46, 18)
            width4Bmp = 128
        ElseIf len = 2 Then
            left4Num = 30
            top4Num = IIf(superScriptLoc = 0, 46, 18)
            len2AddWd = 40
            width4Bmp = 168
        Else
            left4Num = 28
            top4Num = IIf(superScriptLoc = 0, 46, 18)
            len2AddWd = 90
            width4Bmp = 218
        End If

        Dim fontNumSz As Single = 82
        Dim height4Bmp As Integer = 256

        Dim width4Ellipse As Integer = 123
        Dim height4Ellipse As Integer = 123

        Dim left4Ellipse As Integer = 2
        Dim top4Ellipse As Integer = IIf(superScriptLoc = 0, 46, 18)

        If boldCircle Then
            width4Bmp = width4Bmp + 2
            height4Bmp = height4Bmp + 2
            left4Ellipse = left4Ellipse + 2
            top4Ellipse = top4Ellipse + 2
            width4Ellipse = width4Ellipse - 2
            height4Ellipse = height4Ellipse - 2

            left4Num = left4Num + 1
            top4Num = top4Num + 1
        End If

        Dim scale As Single
        If created4mRibbon Then
            scale = scaleDpi
            width4Bmp = width4Bmp * scale
            height4Bmp = height4Bmp * scale
        Else
            scale = scaleDpi2
            fontNumSz = fontNumSz * scale
        End If
        width4Ellipse = width4Ellipse * scale
        height4Ellipse = height4Ellipse * scale
        left4Ellipse = left4Ellipse * scale
        top4Ellipse = top4Ellipse * scale

        mr = mr * scale
        md = md * scale
        left4Num = left4Num * scale
        top4Num = top4Num * scale
        len2AddWd = len2AddWd * scale
        sc = sc * scale

        left4Num = left4Num - sc
        top4Num = top4Num - sc
        width4Ellipse = width4Ellipse - sc * 2
        height4Ellipse = height4Ellipse - sc * 2
        If created4mRibbon Then
            height4Bmp = height4Bmp - sc * 2 * height4Bmp / width4Bmp
            width4Bmp = width4Bmp - sc * 2
        Else
            height4Bmp = height4Bmp - sc * 2 * height4Bmp / width4Bmp / scale
            width4Bmp = width4Bmp - sc * 2 / scale
        End If

        Dim bitmap As New Bitmap(width4Bmp, height4Bmp)
        Dim gBmp As Graphics = Graphics.FromImage(bitmap)

        Dim tempFile As String = IO.Path.GetTempFileName()
        Dim metafile As New Imaging.Metafile(tempFile, gBmp.GetHdc, New Rectangle(0, 0, width4Bmp, height4Bmp), Imaging.MetafileFrameUnit.Pixel)
        Dim c1 As Color = Color.FromArgb(co)
        ' Unlike the filled variant, c2 is not replaced when it equals c1, because nothing is
        ' filled behind the digits.
        Dim c2 As Color = Color.FromArgb(co2)

        Dim myPen As Pen = Nothing
        Dim mFont As Font
        If boldNormal Then
            mFont = New Font(fontName, fontNumSz, FontStyle.Bold)
        Else
            mFont = New Font(fontName, fontNumSz, FontStyle.Regular)
        End If
        Dim distanceOfLayers As Integer
        ' myPen starts as Nothing and is drawn with below, so this call must supply it. distanceOfLayers is the
        ' inset of the inner ring.
        FillParams4DoubleCircle(doubleCircle, boldCircle, c1, scale, myPen, distanceOfLayers)

        Dim g As Graphics = Graphics.FromImage(metafile)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

        If len = 1 Then
            g.DrawEllipse(myPen, New Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse))

            ' The inner ring is inset by distanceOfLayers on every side within the outer one.
            If doubleCircle Then
                left4Ellipse = left4Ellipse + distanceOfLayers
                top4Ellipse = top4Ellipse + distanceOfLayers
                width4Ellipse = width4Ellipse - 2 * distanceOfLayers
                height4Ellipse = height4Ellipse - 2 * distanceOfLayers

                g.DrawEllipse(myPen, New Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse))
            End If

            If noNum = False Then g.DrawString(num, mFont, New SolidBrush(c2), New PointF(left4Num + mr, top4Num + md), StringFormat.GenericTypographic)
        Else
            ' The outer frame is drawn first. The inner frame below overwrites the ellipse
            ' variables, so it must come after.
            g.DrawArc(myPen, New Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse), 90, 180)
            g.DrawLine(myPen, CSng(left4Ellipse + width4Ellipse / 2 - scale), top4Ellipse, CSng(left4Ellipse + width4Ellipse / 2 + len2AddWd + scale), top4Ellipse)
            g.DrawArc(myPen, New Rectangle(left4Ellipse + len2AddWd, top4Ellipse, width4Ellipse, height4Ellipse), 270, 180)
            g.DrawLine(myPen, CSng(left4Ellipse + width4Ellipse / 2 + len2AddWd + scale), top4Ellipse + height4Ellipse, CSng(left4Ellipse + width4Ellipse / 2 - scale), top4Ellipse + height4Ellipse)

            ' len2AddWd is unchanged, so the inner frame keeps the same straight length and only its ends
            ' shrink.
            If doubleCircle Then
                left4Ellipse = left4Ellipse + distanceOfLayers
                top4Ellipse = top4Ellipse + distanceOfLayers
                width4Ellipse = width4Ellipse - 2 * distanceOfLayers
                height4Ellipse = height4Ellipse - 2 * distanceOfLayers

                g.DrawArc(myPen, New Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse), 90, 180)
                g.DrawLine(myPen, CSng(left4Ellipse + width4Ellipse / 2 - scale), top4Ellipse, CSng(left4Ellipse + width4Ellipse / 2 + len2AddWd + scale), top4Ellipse)
                g.DrawArc(myPen, New Rectangle(left4Ellipse + len2AddWd, top4Ellipse, width4Ellipse, height4Ellipse), 270, 180)
                g.DrawLine(myPen, CSng(left4Ellipse + width4Ellipse / 2 + len2AddWd + scale), top4Ellipse + height4Ellipse, CSng(left4Ellipse + width4Ellipse / 2 - scale), top4Ellipse + height4Ellipse)
            End If

            If noNum = False Then g.DrawString(num, mFont, New SolidBrush(c2), New PointF(left4Num + mr, top4Num + md), StringFormat.GenericTypographic)
        End If

        g.Save()
        g.Dispose()
        gBmp.ReleaseHdc()
        gBmp.Dispose()
        metafile.Dispose()
        ' myPen came from FillParams4DoubleCircle and is disposed here with the other drawing
        ' objects.
        bitmap.Dispose() : mFont.Dispose() : myPen.Dispose()

        If delRng4CircledNum Then rng.Delete()

        Dim ips As Word.InlineShapes = rng.InlineShapes
        Dim ip As Word.InlineShape = ips.AddPicture(tempFile, False, True, rng)
        Dim picHeight As Single = wdObj.CentimetersToPoints(width * 2)

        ips = Nothing
        IO.File.Delete(tempFile)
        Try
            ip.LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
            ip.Height = picHeight
            ip.Width = picHeight * width4Bmp / height4Bmp
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Draws a filled circle on a square canvas for normal-height use and hands the digits to
    ''' DrawDigits. It passes s2d and s3d along with the computed font size and position. Every
    ''' digit count uses the same circle.
    ''' </summary>
    Private Sub DrawCircledNumberRegularInv(num As String, fontName As String, width As Single, mr As Single, md As Single, s2d As Single, s3d As Single, sc As Single, co As Integer, co2 As Integer, rng As Word.Range,
                                            noNum As Boolean, fillTens As Boolean, fillHundreds As Boolean, boldCircle As Boolean, boldNormal As Boolean)

        num = FillZeros(num, fillTens, fillHundreds)
        Dim fs As Single
        Dim left4Num As Single
        Dim top4Num As Single

        Dim len As Integer = num.Length
        ' Longer numbers get a smaller font and a lower start so that the digits fit the same
        ' 128-pixel circle: 82 at 36,2 for one digit, 68 at 19,14 for two, and 52 at 13,26 for
        ' three or more.
        If len = 1 Then
            fs = 82
            left4Num = 36
            top4Num = 2
        ElseIf len = 2 Then
            fs = 68
            left4Num = 19
            top4Num = 14
        Else
            fs = 52
            left4Num = 13
            top4Num = 26
        End If

        Dim width4Bmp As Integer = 128
        Dim height4Bmp As Integer = 128

        Dim width4Ellipse As Integer = 123
        Dim height4Ellipse As Integer = 123


        Dim left4Ellipse As Integer = 2
        Dim top4Ellipse As Integer = 2

        If boldCircle Then
            width4Bmp = width4Bmp + 2
            height4Bmp = height4Bmp + 2
            left4Ellipse = left4Ellipse + 2
            top4Ellipse = top4Ellipse + 2
            width4Ellipse = width4Ellipse - 2
            height4Ellipse = height4Ellipse - 2

            left4Num = left4Num + 1
            top4Num = top4Num + 1
        End If

        Dim scale As Single
        If created4mRibbon Then
            scale = scaleDpi
            width4Bmp = width4Bmp * scale
            height4Bmp = height4Bmp * scale
        Else
            scale = scaleDpi2
            fs = fs * scale
        End If
        width4Ellipse = width4Ellipse * scale
        height4Ellipse = height4Ellipse * scale
        left4Ellipse = left4Ellipse * scale
        top4Ellipse = top4Ellipse * scale

        mr = mr * scale
        md = md * scale
        left4Num = left4Num * scale
        top4Num = top4Num * scale
        sc = sc * scale

        left4Num = left4Num - sc
        top4Num = top4Num - sc
        width4Ellipse = width4Ellipse - sc * 2
        height4Ellipse = height4Ellipse - sc * 2
        If created4mRibbon Then
            ' With a square canvas the ratio is 1, so both sides shrink alike. Example: scale 1
            ' and sc 2 give a 124 by 124 canvas.
            height4Bmp = height4Bmp - sc * 2 * height4Bmp / width4Bmp
            width4Bmp = width4Bmp - sc * 2
        Else
            height4Bmp = height4Bmp - sc * 2 * height4Bmp / width4Bmp / scale
            width4Bmp = width4Bmp - sc * 2 / scale
        End If

        Dim bitmap As New Bitmap(width4Bmp, height4Bmp)
        Dim gBmp As Graphics = Graphics.FromImage(bitmap)

        Dim tempFile As String = IO.Path.GetTempFileName()
        Dim metafile As New Imaging.Metafile(tempFile, gBmp.GetHdc, New Rectangle(0, 0, width4Bmp, height4Bmp), Imaging.MetafileFrameUnit.Pixel)
        Dim c1 As Color = Color.FromArgb(co)
        Dim c2 As Color = Color.FromArgb(co2)
        ' As in the superscript filled routine, equal colours would hide the digits, so the text
        ' becomes white.
        If co = co2 Then c2 = Color.White
        Dim brush As New SolidBrush(c1)
        Dim myPen As Pen
        If boldCircle Then
            myPen = New Pen(c1, 8 * scale)
        Else
            myPen = New Pen(c1, 4 * scale)
        End If
        Dim g As Graphics = Graphics.FromImage(metafile)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

        g.FillEllipse(brush, New Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse))
        g.DrawEllipse(myPen, New Rectangle(left4Ellipse, top4Ellipse, width4Ellipse, height4Ellipse))

        ' DrawDigits receives the scaled and trimmed font size and position, together with sc and
        ' the possibly replaced c2.
        If noNum = False Then DrawDigits(g, len, num, s2d, s3d, mr, md, fs, left4Num, top4Num, scale, sc, boldCircle, boldNormal, fontName, c2)

        g.Save()
        g.Dispose()
        gBmp.ReleaseHdc()
        gBmp.Dispose()
        metafile.Dispose()
        bitmap.Dispose() : brush.Dispose() : myPen.Dispose()


        If delRng4CircledNum Then rng.Delete()

        Dim ips As Word.InlineShapes = rng.InlineShapes
        Dim ip As Word.InlineShape = ips.AddPicture(tempFile, False, True, rng)
        ' This canvas is square, so the given width is used as is and the height follows height4Bmp:width4Bmp.
        Dim picWidth As Single = wdObj.CentimetersToPoints(width)

        ips = Nothing
        IO.File.Delete(tempFile)
        Try
            ip.LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
            ip.Width = picWidth
            ip.Height = picWidth * height4Bmp / width4Bmp
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Draws superscript digits with g. For two digits with s2d 1, or three digits with s3d 1 or 2,
    ''' it replaces fs, fx and fy through an UpdateParams helper and squeezes the text horizontally
    ''' by 0.8, 0.6 or 0.5. Every other case draws with the values passed in.
    ''' </summary>
    Private Sub DrawDigitsSS(g As Graphics, len As Integer, num As String, offs As Single, s2d As Single, s3d As Single, mr As Single, md As Single, fs As Single, fx As Single, fy As Single, sd As Single, sc As Single, boldCircle As Boolean, boldNormal As Boolean, superScriptLoc As Integer, fontName As String, c2 As Color)
        Dim mFont As Font
        If len = 2 Then
            If s2d = 1 Then
                UpdateParams2DigitsSS(fs, fx, fy, sd, sc, boldCircle, superScriptLoc, offs)
                mFont = GetFont(boldNormal, fontName, fs)

                ' ScaleTransform also scales the x coordinate of the drawing point, which is why
                ' the helpers divide sc by the same factor. The transform is not reset in this
                ' method, so it remains on g afterwards.
                g.ScaleTransform(0.8, 1)
                g.DrawString(num, mFont, New SolidBrush(c2), New PointF(fx + mr, fy + md), StringFormat.GenericTypographic)
            Else
                mFont = GetFont(boldNormal, fontName, fs)
                g.DrawString(num, mFont, New SolidBrush(c2), New PointF(fx + mr, fy + md), StringFormat.GenericTypographic)
            End If
        ElseIf len = 3 Then
            If s3d = 1 Then
                UpdateParams3Digits1SS(fs, fx, fy, sd, sc, boldCircle, superScriptLoc, offs)
                mFont = GetFont(boldNormal, fontName, fs)

                g.ScaleTransform(0.6, 1)
                g.DrawString(num, mFont, New SolidBrush(c2), New PointF(fx + mr, fy + md), StringFormat.GenericTypographic)
            ElseIf s3d = 2 Then
                UpdateParams3Digits2SS(fs, fx, fy, sd, sc, boldCircle, superScriptLoc, offs)
                mFont = GetFont(boldNormal, fontName, fs)

                g.ScaleTransform(0.5, 1)
                g.DrawString(num, mFont, New SolidBrush(c2), New PointF(fx + mr, fy + md), StringFormat.GenericTypographic)
            Else
                mFont = GetFont(boldNormal, fontName, fs)

                g.DrawString(num, mFont, New SolidBrush(c2), New PointF(fx + mr, fy + md), StringFormat.GenericTypographic)
            End If
        Else
            mFont = GetFont(boldNormal, fontName, fs)

            g.DrawString(num, mFont, New SolidBrush(c2), New PointF(fx + mr, fy + md), StringFormat.GenericTypographic)
        End If
        mFont.Dispose()
    End Sub

    ''' <summary>
    ''' Layout for three digits squeezed to half width: font 80 with base position 49 and 49 or 21.
    ''' fy is 28 lower when superScriptLoc is 0, the same step the drawing routines give the frame.
    ''' </summary>
    Private Sub UpdateParams3Digits2SS(ByRef fs As Single, ByRef fx As Single, ByRef fy As Single, sd As Single, sc As Single, boldCircle As Boolean, superScriptLoc As Integer, offs As Single)
        fs = 80
        fx = 49
        fy = IIf(superScriptLoc = 0, 49, 21)
        If boldCircle Then
            fx = fx + 1
            fy = fy + 1
        End If
        ' The font size follows sd only when created4mRibbon is False. This matches the drawing
        ' routines, which scale the font in that case and the canvas otherwise.
        If created4mRibbon = False Then fs = fs * sd
        fx = fx * sd
        fy = fy * sd

        ' Dividing by 0.5 cancels the ScaleTransform(0.5, 1) in DrawDigitsSS, so the drawn shift
        ' is exactly sc. Example: fx 49, sd 1 and sc 2 give 49 - 4 = 45, drawn at 45 * 0.5 = 22.5,
        ' which equals 49 * 0.5 - 2. The transform leaves y unscaled, so fy loses plain sc.
        fx = fx - sc / 0.5
        fy = fy - sc
        ' offs is an extra upward shift applied after scaling.
        fy = fy - offs

    End Sub

    ''' <summary>
    ''' Layout for three digits squeezed to 0.6 width: a smaller font of 68, start 39, and fy of 57
    ''' or 29, which sits lower than the half-width layout.
    ''' </summary>
    Private Sub UpdateParams3Digits1SS(ByRef fs As Single, ByRef fx As Single, ByRef fy As Single, sd As Single, sc As Single, boldCircle As Boolean, superScriptLoc As Integer, offs As Single)
        fs = 68
        fx = 39
        fy = IIf(superScriptLoc = 0, 57, 29)
        If boldCircle Then
            fx = fx + 1
            fy = fy + 1
        End If
        If created4mRibbon = False Then fs = fs * sd
        fx = fx * sd
        fy = fy * sd

        ' sc / 0.6 offsets the 0.6 horizontal transform. Example: sc 3 subtracts 5, which the
        ' transform turns back into 3.
        fx = fx - sc / 0.6
        fy = fy - sc
        fy = fy - offs
    End Sub

    ''' <summary>
    ''' Layout for two digits squeezed to 0.8 width. Example: superScriptLoc 0, boldCircle True, sd
    ''' 1.5, sc 3 and offs 0 give fx = 27 * 1.5 - 3.75 = 36.75 and fy = 49 * 1.5 - 3 = 70.5.
    ''' </summary>
    Private Sub UpdateParams2DigitsSS(ByRef fs As Single, ByRef fx As Single, ByRef fy As Single, sd As Single, sc As Single, boldCircle As Boolean, superScriptLoc As Integer, offs As Single)
        fs = 80
        fx = 26
        fy = IIf(superScriptLoc = 0, 48, 20)
        If boldCircle Then
            fx = fx + 1
            fy = fy + 1
        End If
        If created4mRibbon = False Then fs = fs * sd
        fx = fx * sd
        fy = fy * sd

        ' Here sc / 0.8 offsets the 0.8 transform, so the drawn digits move left by exactly sc.
        fx = fx - sc / 0.8
        fy = fy - sc
        fy = fy - offs
    End Sub

End Class
