' Renders a circled number as a metafile picture and inserts it into a Word range as an inline
' shape whose width is given in centimetres. DrawCircledNumber picks one of eight drawers from the
' superscript, inverse and long-circle flags. Each drawer shown here pads the number with
' FillZeros and lays out the circle and the digit position on a fixed pixel canvas. It scales that
' layout by a DPI factor and the shrink amount, records the drawing into a temporary file, and
' passes the text to DrawDigits or DrawDigitsSS. Class-level values (created4mRibbon, scaleDpi,
' scaleDpi2, delRng4CircledNum, wpsVersion) control the scaling and whether the range is deleted
' first. FillParams4CircledNumFootnote reads the footnote template settings into the arguments
' that DrawCircledNumber takes.
Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Drawing.Text
Imports System.Drawing.Drawing2D
Imports word = Microsoft.Office.Interop.Word
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Draws num in color c2 at (fx + mr, fy + md). For two digits with s2d = 1, or three digits
    ''' with s3d = 1 or 2, it replaces the font size and position with fixed values and squeezes the
    ''' text horizontally by 0.8, 0.6 or 0.5 through a scale transform on g. The transform stays on
    ''' g, so anything drawn on g afterwards would be squeezed too.
    ''' </summary>
    Private Sub DrawDigits(g As Graphics, len As Integer, num As String, s2d As Single, s3d As Single, _
                           mr As Single, md As Single, fs As Single, fx As Single, fy As Single, sd As Single, sc As Single, _
                           boldCircle As Boolean, boldNormal As Boolean, fontName As String, c2 As Color)
        Dim f As Font
        If len = 2 Then
            If s2d = 1 Then
                Call UpdateParams2Digits(fs, fx, fy, sd, sc, boldCircle)
                f = GetFont(boldNormal, fontName, fs)
                ' The transform multiplies x by 0.8, so the text starts at 0.8 * (fx + mr). This
                ' means the user's move-right amount mr is squeezed as well.
                g.ScaleTransform(0.8, 1)
                g.DrawString(num, f, New SolidBrush(c2), New PointF(fx + mr, fy + md), System.Drawing.StringFormat.GenericTypographic)
            Else
                ' Any s2d other than 1 keeps the caller's size and position and applies no
                ' squeeze.
                f = GetFont(boldNormal, fontName, fs)
                g.DrawString(num, f, New SolidBrush(c2), New PointF(fx + mr, fy + md), System.Drawing.StringFormat.GenericTypographic)
            End If
        ElseIf len = 3 Then
            If s3d = 1 Then
                Call UpdateParams3Digits1(fs, fx, fy, sd, sc, boldCircle)
                f = GetFont(boldNormal, fontName, fs)
                g.ScaleTransform(0.6, 1)
                g.DrawString(num, f, New SolidBrush(c2), New PointF(fx + mr, fy + md), System.Drawing.StringFormat.GenericTypographic)
            ElseIf s3d = 2 Then
                Call UpdateParams3Digits2(fs, fx, fy, sd, sc, boldCircle)
                f = GetFont(boldNormal, fontName, fs)
                g.ScaleTransform(0.5, 1)
                g.DrawString(num, f, New SolidBrush(c2), New PointF(fx + mr, fy + md), System.Drawing.StringFormat.GenericTypographic)
            Else
                f = GetFont(boldNormal, fontName, fs)
                g.DrawString(num, f, New SolidBrush(c2), New PointF(fx + mr, fy + md), System.Drawing.StringFormat.GenericTypographic)
            End If
        Else
            ' One digit, or four or more digits, always use the caller's layout unchanged.
            f = GetFont(boldNormal, fontName, fs)
            g.DrawString(num, f, New SolidBrush(c2), New PointF(fx + mr, fy + md), System.Drawing.StringFormat.GenericTypographic)
        End If
        ' Every branch assigns f, so it is always set when disposed here.
        f.Dispose()
    End Sub

    ''' <summary>
    ''' Three-digit layout for a half-width squeeze, with base font 80 at (49, 5). The value sc /
    ''' 0.5 is taken from x because DrawDigits then halves x, so the net screen shift is sc. That
    ''' matches the left and up shift the circle centre gets when it shrinks. For example, sc = 3
    ''' gives fx -= 6, which lands 3 pixels left after scaling.
    ''' </summary>
    Private Sub UpdateParams3Digits2(ByRef fs As Single, ByRef fx As Single, ByRef fy As Single, sd As Single, sc As Single, boldCircle As Boolean)
        fs = 80 : fx = 49 : fy = 5
        ' In a single-line If, both increments run only when boldCircle is true. This is the same
        ' 1-pixel nudge the drawers give the digits for a bold circle.
        If boldCircle Then fx += 1 : fy += 1
        ' The font size follows sd only when created4mRibbon is false, the same rule the drawers
        ' use for their own font size. Positions always follow sd.
        If Not created4mRibbon Then
            fs *= sd
        End If
        fx *= sd : fy *= sd
        fx -= sc / 0.5F : fy -= sc
    End Sub

    ''' <summary>
    ''' Same scheme for a 0.6 squeeze: base font 68 at (39, 13), with sc / 0.6 taken from x so that
    ''' the shift is sc after scaling.
    ''' </summary>
    Private Sub UpdateParams3Digits1(ByRef fs As Single, ByRef fx As Single, ByRef fy As Single, sd As Single, sc As Single, boldCircle As Boolean)
        fs = 68 : fx = 39 : fy = 13
        If boldCircle Then fx += 1 : fy += 1
        If Not created4mRibbon Then
            fs *= sd
        End If
        fx *= sd : fy *= sd
        fx -= sc / 0.6F : fy -= sc
    End Sub

    ''' <summary>
    ''' Two-digit layout for a 0.8 squeeze. For example, at sd = 1, sc = 0 and no bold, fx = 26
    ''' becomes a screen x of 20.8 plus 0.8 * mr.
    ''' </summary>
    Private Sub UpdateParams2Digits(ByRef fs As Single, ByRef fx As Single, ByRef fy As Single, sd As Single, sc As Single, boldCircle As Boolean)
        fs = 80 : fx = 26 : fy = 4
        If boldCircle Then fx += 1 : fy += 1
        If Not created4mRibbon Then
            fs *= sd
        End If
        fx *= sd : fy *= sd
        fx -= sc / 0.8F : fy -= sc
    End Sub

    ''' <summary>
    ''' Returns a new font that the caller owns. DrawDigits disposes it after drawing.
    ''' </summary>
    Private Function GetFont(boldNormal As Boolean, fontName As String, fs As Single) As Font
        Dim f As Font
        If boldNormal Then
            f = New Font(fontName, fs, FontStyle.Bold)
        Else
            f = New Font(fontName, fs, FontStyle.Regular)
        End If
        Return f
    End Function


    ''' <summary>
    ''' Pads a one- or two-digit number with leading zeros. With both flags "7" becomes "007", and
    ''' with fillTens alone it becomes "07". With fillHundreds alone a single digit stays "7",
    ''' because padding one digit needs fillTens. A two-digit "12" becomes "012" only with
    ''' fillHundreds. Empty strings and strings of three or more characters come back unchanged.
    ''' </summary>
    Private Function FillZeros(num As String, fillTens As Boolean, fillHundreds As Boolean) As String
        Select Case num.Length
            Case 1
                If fillTens AndAlso fillHundreds Then
                    num = "00" & num
                ElseIf fillTens AndAlso Not fillHundreds Then
                    num = "0" & num
                End If
            Case 2
                If fillHundreds Then
                    num = "0" & num
                End If
            Case Else
        End Select
        Return num
    End Function

    Private Sub FillParams4DoubleCircle(doubleCircle As Boolean, boldCircle As Boolean, c As Color, sd As Single, ByRef p As Pen, ByRef distanceOfLayers As Integer)
        ' distanceOfLayers is set only for double circles, so otherwise the caller's value stays. A double
        ' circle uses thinner pens than a single bold circle, so both rings fit.
        If doubleCircle Then
            If boldCircle Then
                p = New Pen(c, 6 * sd)
                ' distanceOfLayers is an Integer, so the inset rounds. For example, 10 * 1.25 = 12.5 gives 12.
                distanceOfLayers = 10 * sd
            Else
                p = New Pen(c, 4 * sd)
                distanceOfLayers = 8 * sd
            End If
        Else
            ' A single circle uses 4 * sd, and bold doubles that to 8 * sd.
            If boldCircle Then
                p = New Pen(c, 8 * sd)
            Else
                p = New Pen(c, 4 * sd)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws a plain or double circled number on a canvas of 128 by 128 base pixels and inserts it
    ''' at rng. The circle is outlined in co and the digits are drawn in co2. The recorded file is
    ''' inserted as an inline picture, sized to width centimetres with the canvas aspect ratio, and
    ''' then deleted.
    ''' </summary>
    Private Sub DrawCircledNumberRegular(num As String,
                               fontName As String,
                               width As Single, mr As Single, md As Single,
                               s2d As Single, s3d As Single, sc As Single, co As Integer, co2 As Integer,
                               rng As Word.Range, noNum As Boolean, fillTens As Boolean, fillHundreds As Boolean,
                               doubleCircle As Boolean, boldCircle As Boolean, boldNormal As Boolean)
        num = FillZeros(num, fillTens, fillHundreds)
        Dim fSizeS(1), fXi(1), fYi(1) As Single
        Dim bmp As Bitmap
        Dim g, gBmp As Graphics
        Dim picPath As String
        Dim shape As Word.InlineShape
        Dim sd, picWidth As Single
        Dim x, y, cw, ch, width4Bmp, height4Bmp As Integer
        Dim c, c2 As Color
        Dim m As Imaging.Metafile
        Dim p As Pen
        Dim distanceOfLayers As Integer
        Dim len As Integer = num.Length
        ' Base font size and text position per digit count, in canvas pixels. More digits get a
        ' smaller font placed lower and further left, and three or more digits share the last set.
        If len = 1 Then
            fSizeS(0) = 82 : fXi(0) = 36 : fYi(0) = 2
        ElseIf len = 2 Then
            fSizeS(0) = 68 : fXi(0) = 19 : fYi(0) = 14
        Else
            fSizeS(0) = 52 : fXi(0) = 13 : fYi(0) = 26
        End If
        ' The 123-pixel circle at (2, 2) leaves room inside the 128-pixel canvas for the half of
        ' the pen width that lies outside the ellipse.
        width4Bmp = 128 : height4Bmp = 128 : cw = 123 : ch = 123 : x = 2 : y = 2
        ' A bold circle gets 2 more canvas pixels and is drawn 2 pixels further in and 2 pixels
        ' smaller, so its centre moves by 1. The digits move 1 pixel to stay centred.
        If boldCircle Then
            width4Bmp += 2 : height4Bmp += 2 : x += 2 : y += 2
            cw -= 2 : ch -= 2
            fXi(0) += 1 : fYi(0) += 1
        End If
        ' When created4mRibbon is set, sd = scaleDpi enlarges the canvas and the font size is not
        ' scaled. Otherwise sd = scaleDpi2 enlarges the font size and the canvas keeps its base
        ' size. Integer values multiplied by sd are rounded back to Integer.
        If created4mRibbon Then
            sd = scaleDpi : width4Bmp *= sd : height4Bmp *= sd
        Else
            sd = scaleDpi2 : fSizeS(0) *= sd
        End If

        cw *= sd : ch *= sd : x *= sd : y *= sd
        mr *= sd : md *= sd : fXi(0) *= sd : fYi(0) *= sd
        ' sc is scaled by sd. The digits then move left and up by sc while the circle loses 2 * sc
        ' in width and height, so the circle centre also moves by sc and the digits stay centred.
        ' For example, sc = 2 at sd = 1 gives a 119-pixel circle centred at 61.5 instead of 64,
        ' and a single digit at x = 34.
        sc *= sd : fXi(0) -= sc : fYi(0) -= sc


        cw -= sc * 2 : ch -= sc * 2
        If created4mRibbon Then
            ' height4Bmp is reduced before width4Bmp because its ratio uses the old width4Bmp. For example, with width4Bmp = height4Bmp
            ' = 160 and a scaled sc of 2.5, both become 155.
            height4Bmp -= sc * 2 * height4Bmp / width4Bmp : width4Bmp -= sc * 2
        Else
            ' In this branch the canvas was not scaled by sd, so the already scaled sc is divided
            ' by sd before it trims the canvas.
            height4Bmp -= sc * 2 * height4Bmp / width4Bmp / sd : width4Bmp -= sc * 2 / sd
        End If

        bmp = New Bitmap(width4Bmp, height4Bmp)
        gBmp = Graphics.FromImage(bmp)
        picPath = System.IO.Path.GetTempFileName
        ' The metafile is recorded against the bitmap's device context and written to the
        ' temporary file at picPath. Its frame is the whole canvas in pixels.
        m = New Imaging.Metafile(picPath, gBmp.GetHdc, New Rectangle(0, 0, width4Bmp, height4Bmp), MetafileFrameUnit.Pixel)
        c = Color.FromArgb(co) : c2 = Color.FromArgb(co2)
        p = Nothing
        ' p is preset to Nothing because it is passed ByRef. FillParams4DoubleCircle always
        ' assigns it a new pen.
        Call FillParams4DoubleCircle(doubleCircle, boldCircle, c, sd, p, distanceOfLayers)
        g = Graphics.FromImage(m)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.AntiAlias
        g.DrawEllipse(p, New Rectangle(x, y, cw, ch))
        If doubleCircle Then
            ' The inner ring is inset by distanceOfLayers on every side.
            x += distanceOfLayers : y += distanceOfLayers : cw -= 2 * distanceOfLayers : ch -= 2 * distanceOfLayers
            g.DrawEllipse(p, New Rectangle(x, y, cw, ch))
        End If
        If Not noNum Then
            Call DrawDigits(g, len, num, s2d, s3d, mr, md, fSizeS(0), fXi(0), fYi(0), sd, sc, boldCircle, boldNormal, fontName, c2)
        End If
        ' Disposing g ends the recording, and the device context is released before its Graphics
        ' is disposed. Disposing m finishes the file so that AddPicture can read it and
        ' File.Delete can remove it.
        g.Save()
        g.Dispose()
        gBmp.ReleaseHdc()
        gBmp.Dispose()
        m.Dispose()
        bmp.Dispose() : p.Dispose()
        ' The range is deleted before insertion only when delRng4CircledNum and wpsVersion are
        ' both set.
        If delRng4CircledNum AndAlso wpsVersion Then
            rng.Delete()
        End If
        ' The picture is embedded rather than linked, so the temporary file can be deleted right
        ' after insertion.
        shape = rng.InlineShapes.AddPicture(picPath, False, True, rng)
        picWidth = wdObj.CentimetersToPoints(width)
        
        File.Delete(picPath)

        ' The width is set in points converted from centimetres, and the height follows the canvas
        ' ratio, so a square canvas gives equal width and height. Any exception here is ignored
        ' and the picture keeps its inserted size.
        Try
            shape.LockAspectRatio = MsoTriState.msoTrue
            shape.Width = picWidth
            shape.Height = picWidth * height4Bmp / width4Bmp
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Draws a filled disc on a canvas twice as tall as it is wide, with the circle near the top
    ''' and blank space below it, and inserts the result the same way as the regular drawer. The
    ''' disc is filled and outlined in co, and the digits use co2. With three or more digits and
    ''' largeCircle, the picture is inserted 1.3 times wider on a canvas shortened by the same
    ''' factor.
    ''' </summary>
    Private Sub DrawCircledNumberSuperScriptInv(num As String,
                               fontName As String,
                               width As Single, mr As Single, md As Single,
                               s2d As Single, s3d As Single, sc As Single, co As Integer, co2 As Integer,
                               largeCircle As Boolean, rng As Word.Range, noNum As Boolean, fillTens As Boolean, fillHundreds As Boolean,
                               boldCircle As Boolean, boldNormal As Boolean, superScriptLoc As Integer)
        num = FillZeros(num, fillTens, fillHundreds)
        Dim fSizeS(1), fXi(1), fYi(1) As Single
        Dim bmp As Bitmap
        Dim g, gBmp As Graphics
        Dim picPath As String
        Dim shape As Word.InlineShape
        Dim sd, picWidth As Single
        Dim x, y, cw, ch, width4Bmp, height4Bmp As Integer
        Dim c, c2 As Color
        Dim m As Imaging.Metafile
        Dim offs As Integer
        Dim len As Integer = num.Length
        Dim enlargeRatio As Single
        Dim br As SolidBrush, p As Pen
        ' Digit y positions are the regular offsets plus the circle's top. For superScriptLoc 0
        ' the circle starts at 46, so one, two and three digits sit at 46, 58 and 70, that is 0,
        ' 12 and 24 below the circle top. Any other superScriptLoc puts the circle at 18, which is
        ' 28 pixels higher.
        If len = 1 Then
            fSizeS(0) = 82 : fXi(0) = 36
            fYi(0) = IIf(superScriptLoc = 0, 46, 18)
            enlargeRatio = 1
        ElseIf len = 2 Then
            fSizeS(0) = 68 : fXi(0) = 19
            fYi(0) = IIf(superScriptLoc = 0, 58, 30)
            enlargeRatio = 1
        Else
            fSizeS(0) = 52 : fXi(0) = 13
            fYi(0) = IIf(superScriptLoc = 0, 70, 42)
            ' Only three or more digits can be enlarged.
            enlargeRatio = IIf(largeCircle, 1.3, 1)
        End If
        ' For superScriptLoc 0 the 123-pixel circle spans y 46 to 169, which leaves 87 blank
        ' pixels below it on the 256-pixel canvas. A top of 18 leaves 115.
        width4Bmp = 128 : height4Bmp = 256
        cw = 123 : ch = 123 : x = 2
        y = IIf(superScriptLoc = 0, 46, 18)
        If boldCircle Then
            width4Bmp += 2 : height4Bmp += 2 : x += 2 : y += 2
            cw -= 2 : ch -= 2
            fXi(0) += 1 : fYi(0) += 1
        End If
        If created4mRibbon Then
            sd = scaleDpi : width4Bmp *= sd : height4Bmp *= sd
        Else
            sd = scaleDpi2 : fSizeS(0) *= sd
        End If

        cw *= sd : ch *= sd : x *= sd : y *= sd
        mr *= sd : md *= sd : fXi(0) *= sd : fYi(0) *= sd
        sc *= sd : fXi(0) -= sc : fYi(0) -= sc

        cw -= sc * 2 : ch -= sc * 2
        If created4mRibbon Then
            height4Bmp -= sc * 2 * height4Bmp / width4Bmp : width4Bmp -= sc * 2
        Else
            height4Bmp -= sc * 2 * height4Bmp / width4Bmp / sd : width4Bmp -= sc * 2 / sd
        End If

        ' An enlarged 3-digit circle shortens the canvas, and the inserted width is later
        ' multiplied by enlargeRatio. For example, with width4Bmp = 128 and height4Bmp = 256 at enlargeRatio 1.3, the height
        ' becomes about 197.
        height4Bmp = height4Bmp / enlargeRatio

        offs = 0
        If enlargeRatio > 1 Then
            ' This shifts the circle and digits up to fit the shortened canvas. For example, 128 *
            ' 0.3 / 2 - 2 = 17.2 is truncated to 17 here because offs is an Integer. offs is then
            ' passed to DrawDigitsSS as the offset.
            offs = width4Bmp * (enlargeRatio - 1)
            offs = offs / 2 - 2
        End If
        y -= offs
        fYi(0) -= offs

        bmp = New Bitmap(width4Bmp, height4Bmp)
        gBmp = Graphics.FromImage(bmp)
        picPath = System.IO.Path.GetTempFileName()
        m = New Imaging.Metafile(picPath, gBmp.GetHdc, New Rectangle(0, 0, width4Bmp, height4Bmp), MetafileFrameUnit.Pixel)
        c = Color.FromArgb(co) : c2 = Color.FromArgb(co2)
        ' Equal colors would hide the digits on the filled disc, so the digits switch to white.
        If co = co2 Then c2 = Color.White
        br = New SolidBrush(c)
        ' This drawer has no double circle, and the pen widths match those FillParams4DoubleCircle
        ' gives a single circle.
        If boldCircle Then
            p = New Pen(c, 8 * sd)
        Else
            p = New Pen(c, 4 * sd)
        End If
        g = Graphics.FromImage(m)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.AntiAlias
        g.FillEllipse(br, New Rectangle(x, y, cw, ch))
        g.DrawEllipse(p, New Rectangle(x, y, cw, ch))

        If Not noNum Then
            Call DrawDigitsSS(g, len, num, offs, s2d, s3d, mr, md, fSizeS(0), fXi(0), fYi(0), sd, sc, boldCircle, boldNormal, superScriptLoc, fontName, c2)
        End If
        g.Save()
        g.Dispose()
        gBmp.ReleaseHdc()
        gBmp.Dispose()
        m.Dispose()
        bmp.Dispose() : br.Dispose() : p.Dispose()
        ' This drawer deletes the range whenever delRng4CircledNum is set, without the wpsVersion
        ' check the other drawers make.
        If delRng4CircledNum Then
            rng.Delete()
        End If
        shape = rng.InlineShapes.AddPicture(picPath, False, True, rng)
        ' Multiplying the width by enlargeRatio after dividing the canvas height by it keeps the
        ' inserted height unchanged. For example, with width 0.4 cm the picture is 0.52 cm wide
        ' and 0.52 * 197 / 128, about 0.8 cm, high, the same as an unenlarged 0.4 * 256 / 128.
        picWidth = wdObj.CentimetersToPoints(width * enlargeRatio)

        File.Delete(picPath)
        Try
            shape.LockAspectRatio = MsoTriState.msoTrue
            shape.Width = picWidth
            shape.Height = picWidth * height4Bmp / width4Bmp
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Outline-only counterpart of DrawCircledNumberSuperScriptInv. It uses the same tall canvas,
    ''' superScriptLoc placement, enlargement and shift. Here the pen comes from
    ''' FillParams4DoubleCircle, an inner ring can be added, and the digits keep co2 even when it
    ''' equals co.
    ''' </summary>
    Private Sub DrawCircledNumberSuperScript(num As String,
                               fontName As String,
                               width As Single, mr As Single, md As Single,
                               s2d As Single, s3d As Single, sc As Single, co As Integer, co2 As Integer,
                               largeCircle As Boolean, rng As Word.Range, noNum As Boolean, fillTens As Boolean, fillHundreds As Boolean,
                               doubleCircle As Boolean, boldCircle As Boolean, boldNormal As Boolean, superScriptLoc As Integer)
        num = FillZeros(num, fillTens, fillHundreds)
        Dim fSizeS(1), fXi(1), fYi(1) As Single
        Dim bmp As Bitmap
        Dim g, gBmp As Graphics
        Dim picPath As String
        Dim shape As Word.InlineShape
        Dim sd, picWidth As Single
        Dim x, y, cw, ch, width4Bmp, height4Bmp As Integer
        Dim c, c2 As Color
        Dim m As Imaging.Metafile
        Dim p As Pen
        Dim distanceOfLayers As Integer
        ' offs is Single here, but y is an Integer, so y -= offs still rounds while fYi keeps the
        ' fraction.
        Dim offs As Single
        Dim len As Integer = num.Length
        Dim enlargeRatio As Single
        If len = 1 Then
            fSizeS(0) = 82 : fXi(0) = 36
            fYi(0) = IIf(superScriptLoc = 0, 46, 18)
            enlargeRatio = 1
        ElseIf len = 2 Then
            fSizeS(0) = 68 : fXi(0) = 19
            fYi(0) = IIf(superScriptLoc = 0, 58, 30)
            enlargeRatio = 1
        Else
            fSizeS(0) = 52 : fXi(0) = 13
            fYi(0) = IIf(superScriptLoc = 0, 70, 42)
            enlargeRatio = IIf(largeCircle, 1.3, 1)
        End If
        width4Bmp = 128 : height4Bmp = 256
        cw = 123 : ch = 123 : x = 2
        y = IIf(superScriptLoc = 0, 46, 18)
        If boldCircle Then
            width4Bmp += 2 : height4Bmp += 2 : x += 2 : y += 2
            cw -= 2 : ch -= 2
            fXi(0) += 1 : fYi(0) += 1
        End If
        If created4mRibbon Then
            sd = scaleDpi : width4Bmp *= sd : height4Bmp *= sd
        Else
            sd = scaleDpi2 : fSizeS(0) *= sd
        End If

        cw *= sd : ch *= sd : x *= sd : y *= sd
        mr *= sd : md *= sd : fXi(0) *= sd : fYi(0) *= sd
        sc *= sd : fXi(0) -= sc : fYi(0) -= sc

        cw -= sc * 2 : ch -= sc * 2
        If created4mRibbon Then
            height4Bmp -= sc * 2 * height4Bmp / width4Bmp : width4Bmp -= sc * 2
        Else
            height4Bmp -= sc * 2 * height4Bmp / width4Bmp / sd : width4Bmp -= sc * 2 / sd
        End If

        height4Bmp = height4Bmp / enlargeRatio

        offs = 0
        If enlargeRatio > 1 Then
            ' This gives the same shift as the inverted version but stays fractional. For example,
            ' width4Bmp = 128 gives 17.2.
            offs = width4Bmp * (enlargeRatio - 1)
            offs = offs / 2 - 2
        End If
        y -= offs
        fYi(0) -= offs
        bmp = New Bitmap(width4Bmp, height4Bmp)
        gBmp = Graphics.FromImage(bmp)
        picPath = System.IO.Path.GetTempFileName()
        m = New Imaging.Metafile(picPath, gBmp.GetHdc, New Rectangle(0, 0, width4Bmp, height4Bmp), MetafileFrameUnit.Pixel)
        c = Color.FromArgb(co) : c2 = Color.FromArgb(co2)
        p = Nothing
        Call FillParams4DoubleCircle(doubleCircle, boldCircle, c, sd, p, distanceOfLayers)
        g = Graphics.FromImage(m)
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.TextRenderingHint = TextRenderingHint.AntiAlias
        g.DrawEllipse(p, New Rectangle(x, y, cw, ch))
        If doubleCircle Then
            x += distanceOfLayers : y += distanceOfLayers : cw -= 2 * distanceOfLayers : ch -= 2 * distanceOfLayers
            g.DrawEllipse(p, New Rectangle(x, y, cw, ch))
        End If
        If Not noNum Then
            Call DrawDigitsSS(g, len, num, offs, s2d, s3d, mr, md, fSizeS(0), fXi(0), fYi(0), sd, sc, boldCircle, boldNormal, superScriptLoc, fontName, c2)
        End If
        g.Save()
        g.Dispose()
        gBmp.ReleaseHdc()
        gBmp.Dispose()
        m.Dispose()
        bmp.Dispose() : p.Dispose()
        ' As in the regular drawer, the range is deleted first only when both flags are set.
        If delRng4CircledNum AndAlso wpsVersion Then
            rng.Delete()
        End If
        shape = rng.InlineShapes.AddPicture(picPath, False, True, rng)
        ' The same enlargement as the inverted drawer keeps the inserted height equal to that of
        ' an unenlarged circle.
        picWidth = wdObj.CentimetersToPoints(width * enlargeRatio)

        File.Delete(picPath)
        Try
            shape.LockAspectRatio = MsoTriState.msoTrue
            shape.Width = picWidth
            shape.Height = picWidth * height4Bmp / width4Bmp
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Chooses one of eight drawers from three flags: ss for superscript or regular, inv for the
    ''' filled variant, and longCircle for the LC variant. The LC drawers receive no s2d, s3d or
    ''' largeCircle, and the inverted ones receive no doubleCircle. The regular ones receive no
    ''' largeCircle or superScriptLoc, so those settings cannot affect the paths that omit them.
    ''' </summary>
    Private Sub DrawCircledNumber(num As String, fontName As String, width As Single, ss As Boolean,
                                 mr As Single, md As Single, s2d As Single, s3d As Single, sc As Single,
                                 co As Integer, co2 As Integer, inv As Boolean, largeCircle As Boolean,
                                 longCircle As Boolean, doubleCircle As Boolean,
                                 fillTens As Boolean, fillHundreds As Boolean, rng As Word.Range,
                                 Optional noNum As Boolean = False, Optional boldCircle As Boolean = False,
                                 Optional boldNormal As Boolean = False, Optional superScriptLoc As Integer = 0)
        If ss Then
            If inv Then
                If longCircle Then
                    DrawCircledNumberSuperScriptInvLC(num, fontName, width, mr, md, sc, co, co2, rng, noNum, fillTens, fillHundreds, boldCircle, boldNormal, superScriptLoc)
                Else
                    Call DrawCircledNumberSuperScriptInv(num, fontName, width, mr, md, s2d, s3d, sc, co, co2, largeCircle, rng, noNum, fillTens, fillHundreds, boldCircle, boldNormal, superScriptLoc)
                End If
            Else
                If longCircle Then
                    DrawCircledNumberSuperScriptLC(num, fontName, width, mr, md, sc, co, co2, rng, noNum, fillTens, fillHundreds, doubleCircle, boldCircle, boldNormal, superScriptLoc)
                Else
                    Call DrawCircledNumberSuperScript(num, fontName, width, mr, md, s2d, s3d, sc, co, co2, largeCircle, rng, noNum, fillTens, fillHundreds, doubleCircle, boldCircle, boldNormal, superScriptLoc)
                End If
            End If
        Else
            If inv Then
                If longCircle Then
                    DrawCircledNumberRegularInvLC(num, fontName, width, mr, md, sc, co, co2, rng, noNum, fillTens, fillHundreds, boldCircle, boldNormal)
                Else
                    Call DrawCircledNumberRegularInv(num, fontName, width, mr, md, s2d, s3d, sc, co, co2, rng, noNum, fillTens, fillHundreds, boldCircle, boldNormal)
                End If
            Else
                If longCircle Then
                    DrawCircledNumberRegularLC(num, fontName, width, mr, md, sc, co, co2, rng, noNum, fillTens, fillHundreds, doubleCircle, boldCircle, boldNormal)
                Else
                    Call DrawCircledNumberRegular(num, fontName, width, mr, md, s2d, s3d, sc, co, co2, rng, noNum, fillTens, fillHundreds, doubleCircle, boldCircle, boldNormal)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Looks up the trimmed text in dicFontSize first, so entries there take priority over a
    ''' numeric reading. Any other text is converted to Single, and text that is neither a key nor a
    ''' number throws InvalidCastException.
    ''' </summary>
    Private Function GetFontSizeAsSingle(fontSize As String) As Single
        Dim fz As Single
        If dicFontSize.Keys.Contains(Trim(fontSize)) Then
            fz = dicFontSize(Trim(fontSize))
        Else
            fz = Trim(fontSize)
        End If
        GetFontSizeAsSingle = fz
    End Function


    ''' <summary>
    ''' Copies the footnote settings of curTS into the ByRef arguments that DrawCircledNumber takes.
    ''' Both colors come from numberColor, so in the inverted superscript drawer the digits turn
    ''' white on the filled disc.
    ''' </summary>
    Private Sub FillParams4CircledNumFootnote(ByRef curTS As ModTypeDef.TemplateSetup,
                                              ByRef fontName As String,
                                              ByRef width As Single,
                                              ByRef ss As Boolean,
                                              ByRef mr As Single,
                                              ByRef md As Single,
                                              ByRef s2d As Single,
                                              ByRef s3d As Single,
                                              ByRef sc As Single,
                                              ByRef color As Integer,
                                              ByRef color2 As Integer,
                                              ByRef inverse As Boolean,
                                              ByRef largeCircle As Boolean,
                                              ByRef longCircle As Boolean,
                                              ByRef doubleCircle As Boolean,
                                              ByRef fillTens As Boolean,
                                              ByRef fillHundreds As Boolean,
                                              ByRef boldCircle As Boolean,
                                              ByRef boldNormal As Boolean,
                                              ByRef superScriptLoc As Integer)

        Dim fontSize As Single
        With curTS.thesisFootNotes
            fontName = .fontName
            fontSize = GetFontSizeAsSingle(.fontSizeFootnote)
            ss = .superScriptFootnote
            mr = .moveRight : md = .moveDown : s2d = .shrink2Digits : s3d = .shrink3Digits : sc = .shrinkCircle
            color = .numberColor : color2 = .numberColor
            inverse = .inverse : largeCircle = .largeCircle : longCircle = .longCircle : doubleCircle = .doubleCircle
            fillTens = .fillTens : fillHundreds = .fillHundreds
            boldCircle = .boldCircle : boldNormal = .boldNormal
            superScriptLoc = .superScriptLoc
        End With
        If ss Then
            ' The width in centimetres scales with the footnote font size, from 0.2 cm for
            ' superscript or 0.4 cm otherwise at 12 points, rounded to two decimals. For example,
            ' a 9-point footnote gives 0.15 or 0.3.
            width = Math.Round(0.2F * fontSize / 12, 2)
        Else
            width = Math.Round(0.4F * fontSize / 12, 2)
        End If
    End Sub

End Class
