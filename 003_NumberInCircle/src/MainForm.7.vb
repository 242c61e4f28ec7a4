Option Explicit On
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    Private Sub DrawCircledNumberSuperScriptInvLC(num As String, fontName As String, width As Single, mr As Single, md As Single, sc As Single, co As Integer, co2 As Integer, rng As Word.Range, noNum As Boolean,
                                                  fillTens As Boolean, fillHundreds As Boolean, boldCircle As Boolean, boldNormal As Boolean, superScriptLoc As Integer)

        num = FillZeros(num, fillTens, fillHundreds)
        Dim sw As Integer

        Dim fir As Single
        Dim sed As Single
        Dim ai As Single

        ' Canvas width is 128 plus ai, the straight section between the two half circles: 168 for
        ' two digits, 218 for three. Any other length uses the three-digit layout.
        Dim len As Integer = num.Length
        If len = 1 Then
            fir = 36
            sed = IIf(superScriptLoc = 0, 46, 18)
            sw = 128
        ElseIf len = 2 Then
            fir = 30
            sed = IIf(superScriptLoc = 0, 46, 18)
            ai = 40
            sw = 168
        Else
            fir = 28
            sed = IIf(superScriptLoc = 0, 46, 18)
            ai = 90
            sw = 218
        End If

        Dim sh As Single = 82
        Dim shh As Integer = 256

        Dim wW As Integer = 123
        Dim hH As Integer = 123

        Dim xi As Integer = 2
        ' yi and sed share the same value, so the number moves with the frame. superScriptLoc 0
        ' puts the frame lower in the 256-tall canvas; any other value puts it higher.
        Dim yi As Integer = IIf(superScriptLoc = 0, 46, 18)

        ' The bold pen is twice as wide (8 against 4), so the canvas grows by 2 and the frame
        ' shrinks and shifts by 2 to keep the thicker stroke inside.
        If boldCircle Then
            sw = sw + 2
            shh = shh + 2
            xi = xi + 2
            yi = yi + 2
            wW = wW - 2
            hH = hH - 2

            fir = fir + 1
            sed = sed + 1
        End If

        Dim scale As Single
        ' From the ribbon the canvas is scaled and the font size is not. Otherwise the font size
        ' is scaled and the canvas stays in unscaled pixels.
        If created4mRibbon Then
            scale = scaleDpi
            ' sw and shh are Integer, so the scaled values are rounded to whole pixels.
            sw = sw * scale
            shh = shh * scale
        Else
            scale = scaleDpi2
            sh = sh * scale
        End If
        wW = wW * scale
        hH = hH * scale
        xi = xi * scale
        yi = yi * scale

        mr = mr * scale
        md = md * scale
        fir = fir * scale
        sed = sed * scale
        ai = ai * scale
        sc = sc * scale

        ' sc shrinks the frame by sc on each side and moves the text up and left by the same
        ' amount.
        fir = fir - sc
        sed = sed - sc
        wW = wW - sc * 2
        hH = hH - sc * 2
        If created4mRibbon Then
            ' Height shrinks in proportion to the width trim so the canvas keeps its ratio, and it
            ' must read sw before sw is trimmed on the next line. Example: scale 1.5 and sc 2 give
            ' sc 3, sw 192 and shh 384; shh drops by 3*2*384/192 = 12 to 372, then sw drops to
            ' 186.
            shh = shh - sc * 2 * shh / sw
            sw = sw - sc * 2
        Else
            ' Here sw and shh were never scaled, so sc is divided by scale to trim them in
            ' unscaled units. shh is again computed from the untrimmed sw.
            shh = shh - sc * 2 * shh / sw / scale
            sw = sw - sc * 2 / scale
        End If

        ' This bitmap only supplies the reference device context for the metafile; nothing is
        ' drawn on it.
        Dim bitmap As New Bitmap(sw, shh)
        Dim gg As Graphics = Graphics.FromImage(bitmap)

        Dim tempFile As String = IO.Path.GetTempFileName()
        Dim mf1 As New Imaging.Metafile(tempFile, gg.GetHdc, New Rectangle(0, 0, sw, shh), Imaging.MetafileFrameUnit.Pixel)
        Dim c1 As Color = Color.FromArgb(co)
        Dim c2 As Color = Color.FromArgb(co2)
        ' With equal colours the number would vanish into the fill, so it is drawn in white.
        If co = co2 Then c2 = Color.White
        Dim SB As New SolidBrush(c1)
        Dim mFont As Font
        If boldNormal Then
            mFont = New Font(fontName, sh, FontStyle.Bold)
        Else
            mFont = New Font(fontName, sh, FontStyle.Regular)
        End If
        Dim myPen As Pen
        If boldCircle Then
            myPen = New Pen(c1, 8 * scale)
        Else
            myPen = New Pen(c1, 4 * scale)
        End If
        Dim g As Graphics = Graphics.FromImage(mf1)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

        If len = 1 Then
            g.FillEllipse(SB, New Rectangle(xi, yi, wW, hH))
            g.DrawEllipse(myPen, New Rectangle(xi, yi, wW, hH))
            If noNum = False Then g.DrawString(num, mFont, New SolidBrush(c2), New PointF(fir + mr, sed + md), StringFormat.GenericTypographic)
        Else
            ' Two or more digits give a rounded frame made of a left half ellipse, a middle
            ' rectangle and a right half ellipse shifted by ai.
            g.FillPie(SB, New Rectangle(xi, yi, wW, hH), 90, 180)
            ' The rectangle reaches one scale unit past each half ellipse's centre so that no seam
            ' shows between the pieces.
            g.FillRectangle(SB, CSng(xi + wW / 2 - scale), yi, ai + 2 * scale, hH)
            g.FillPie(SB, New Rectangle(xi + ai, yi, wW, hH), 270, 180)

            g.DrawArc(myPen, New Rectangle(xi, yi, wW, hH), 90, 180)
            ' The outline is the two arcs joined by top and bottom lines, extended by scale at
            ' each end like the fill.
            g.DrawLine(myPen, CSng(xi + wW / 2 - scale), yi, CSng(xi + wW / 2 + ai + scale), yi)
            g.DrawArc(myPen, New Rectangle(xi + ai, yi, wW, hH), 270, 180)
            g.DrawLine(myPen, CSng(xi + wW / 2 + ai + scale), yi + hH, CSng(xi + wW / 2 - scale), yi + hH)

            If noNum = False Then g.DrawString(num, mFont, New SolidBrush(c2), New PointF(fir + mr, sed + md), StringFormat.GenericTypographic)
        End If

        g.Save()
        g.Dispose()
        gg.ReleaseHdc()
        gg.Dispose()
        ' Disposing the metafile finishes writing tempFile, which must happen before AddPicture
        ' reads it.
        mf1.Dispose()
        bitmap.Dispose() : SB.Dispose() : mFont.Dispose() : myPen.Dispose()

        ' When set, the range is cleared so the picture replaces it instead of being inserted
        ' beside it.
        If delRng4CircledNum Then rng.Delete()

        Dim ips As Word.InlineShapes = rng.InlineShapes
        ' The picture is embedded rather than linked (LinkToFile False, SaveWithDocument True), so
        ' the temp file can be deleted right after.
        Dim ip As Word.InlineShape = ips.AddPicture(tempFile, False, True, rng)
        ' The canvas is 256 tall against a 128-wide circle, so the given width is doubled to set
        ' the picture height. The picture width then follows the canvas ratio.
        Dim width1 As Single = wdObj.CentimetersToPoints(width * 2)

        ips = Nothing
        IO.File.Delete(tempFile)
        ' If sizing fails, the picture stays in the document at its inserted size.
        Try
            ip.LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
            ip.Height = width1
            ip.Width = width1 * sw / shh
        Catch ex As Exception
        End Try
    End Sub

    Private Sub DrawCircledNumberSuperScriptLC(num As String, fontName As String, width As Single, mr As Single, md As Single, sc As Single, co As Integer, co2 As Integer, rng As Word.Range, noNum As Boolean,
                                               fillTens As Boolean, fillHundreds As Boolean, doubleCircle As Boolean, boldCircle As Boolean, boldNormal As Boolean, superScriptLoc As Integer)

        num = FillZeros(num, fillTens, fillHundreds)
        Dim sw As Integer
        Dim fir As Single
        Dim sed As Single
        Dim ai As Single

        Dim len As Integer = num.Length
        If len = 1 Then
            fir = 36
            sed = IIf(superScriptLoc = 0, 46, 18)
            sw = 128
        ElseIf len = 2 Then
            fir = 30
            sed = IIf(superScriptLoc = 0, 46, 18)
            ai = 40
            sw = 168
        Else
            fir = 28
            sed = IIf(superScriptLoc = 0, 46, 18)
            ai = 90
            sw = 218
        End If

        Dim sh As Single = 82
        Dim shh As Integer = 256

        Dim wW As Integer = 123
        Dim hH As Integer = 123

        Dim xi As Integer = 2
        Dim yi As Integer = IIf(superScriptLoc = 0, 46, 18)

        If boldCircle Then
            sw = sw + 2
            shh = shh + 2
            xi = xi + 2
            yi = yi + 2
            wW = wW - 2
            hH = hH - 2

            fir = fir + 1
            sed = sed + 1
        End If

        Dim scale As Single
        If created4mRibbon Then
            scale = scaleDpi
            sw = sw * scale
            shh = shh * scale
        Else
            scale = scaleDpi2
            sh = sh * scale
        End If
        wW = wW * scale
        hH = hH * scale
        xi = xi * scale
        yi = yi * scale

        mr = mr * scale
        md = md * scale
        fir = fir * scale
        sed = sed * scale
        ai = ai * scale
        sc = sc * scale

        fir = fir - sc
        sed = sed - sc
        wW = wW - sc * 2
        hH = hH - sc * 2
        If created4mRibbon Then
            shh = shh - sc * 2 * shh / sw
            sw = sw - sc * 2
        Else
            shh = shh - sc * 2 * shh / sw / scale
            sw = sw - sc * 2 / scale
        End If

        Dim bitmap As New Bitmap(sw, shh)
        Dim gg As Graphics = Graphics.FromImage(bitmap)

        Dim tempFile As String = IO.Path.GetTempFileName()
        Dim mf1 As New Imaging.Metafile(tempFile, gg.GetHdc, New Rectangle(0, 0, sw, shh), Imaging.MetafileFrameUnit.Pixel)
        Dim c1 As Color = Color.FromArgb(co)
        ' There is no fill here, so equal colours are not swapped to white.
        Dim c2 As Color = Color.FromArgb(co2)

        Dim myPen2 As Pen = Nothing
        Dim mFont As Font
        If boldNormal Then
            mFont = New Font(fontName, sh, FontStyle.Bold)
        Else
            mFont = New Font(fontName, sh, FontStyle.Regular)
        End If
        Dim w As Integer
        ' myPen2 starts as Nothing and is drawn with below, so this call must supply it. w is the
        ' inset of the inner ring.
        FillParams4DoubleCircle(doubleCircle, boldCircle, c1, scale, myPen2, w)

        Dim g As Graphics = Graphics.FromImage(mf1)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

        If len = 1 Then
            g.DrawEllipse(myPen2, New Rectangle(xi, yi, wW, hH))

            ' The inner ring is inset by w on every side within the outer one.
            If doubleCircle Then
                xi = xi + w
                yi = yi + w
                wW = wW - 2 * w
                hH = hH - 2 * w

                g.DrawEllipse(myPen2, New Rectangle(xi, yi, wW, hH))
            End If

            If noNum = False Then g.DrawString(num, mFont, New SolidBrush(c2), New PointF(fir + mr, sed + md), StringFormat.GenericTypographic)
        Else
            g.DrawArc(myPen2, New Rectangle(xi, yi, wW, hH), 90, 180)
            g.DrawLine(myPen2, CSng(xi + wW / 2 - scale), yi, CSng(xi + wW / 2 + ai + scale), yi)
            g.DrawArc(myPen2, New Rectangle(xi + ai, yi, wW, hH), 270, 180)
            g.DrawLine(myPen2, CSng(xi + wW / 2 + ai + scale), yi + hH, CSng(xi + wW / 2 - scale), yi + hH)

            ' ai is unchanged, so the inner frame keeps the same straight length and only its ends
            ' shrink.
            If doubleCircle Then
                xi = xi + w
                yi = yi + w
                wW = wW - 2 * w
                hH = hH - 2 * w

                g.DrawArc(myPen2, New Rectangle(xi, yi, wW, hH), 90, 180)
                g.DrawLine(myPen2, CSng(xi + wW / 2 - scale), yi, CSng(xi + wW / 2 + ai + scale), yi)
                g.DrawArc(myPen2, New Rectangle(xi + ai, yi, wW, hH), 270, 180)
                g.DrawLine(myPen2, CSng(xi + wW / 2 + ai + scale), yi + hH, CSng(xi + wW / 2 - scale), yi + hH)
            End If

            If noNum = False Then g.DrawString(num, mFont, New SolidBrush(c2), New PointF(fir + mr, sed + md), StringFormat.GenericTypographic)
        End If

        g.Save()
        g.Dispose()
        gg.ReleaseHdc()
        gg.Dispose()
        mf1.Dispose()
        bitmap.Dispose() : mFont.Dispose() : myPen2.Dispose()

        If delRng4CircledNum Then rng.Delete()

        Dim ips As Word.InlineShapes = rng.InlineShapes
        Dim ip As Word.InlineShape = ips.AddPicture(tempFile, False, True, rng)
        Dim width1 As Single = wdObj.CentimetersToPoints(width * 2)

        ips = Nothing
        IO.File.Delete(tempFile)
        Try
            ip.LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
            ip.Height = width1
            ip.Width = width1 * sw / shh
        Catch ex As Exception
        End Try
    End Sub

    Private Sub DrawCircledNumberRegularInv(num As String, fontName As String, width As Single, mr As Single, md As Single, s2d As Single, s3d As Single, sc As Single, co As Integer, co2 As Integer, rng As Word.Range,
                                            noNum As Boolean, fillTens As Boolean, fillHundreds As Boolean, boldCircle As Boolean, boldNormal As Boolean)

        num = FillZeros(num, fillTens, fillHundreds)
        Dim fs As Single
        Dim fir As Single
        Dim sed As Single

        Dim len As Integer = num.Length
        If len = 1 Then
            fs = 82
            fir = 36
            sed = 2
        ElseIf len = 2 Then
            fs = 68
            fir = 19
            sed = 14
        Else
            fs = 52
            fir = 13
            sed = 26
        End If

        Dim sw As Integer = 128
        Dim shh As Integer = 128

        Dim wW As Integer = 123
        Dim hH As Integer = 123


        Dim xi As Integer = 2
        Dim yi As Integer = 2

        If boldCircle Then
            sw = sw + 2
            shh = shh + 2
            xi = xi + 2
            yi = yi + 2
            wW = wW - 2
            hH = hH - 2

            fir = fir + 1
            sed = sed + 1
        End If

        Dim scale As Single
        If created4mRibbon Then
            scale = scaleDpi
            sw = sw * scale
            shh = shh * scale
        Else
            scale = scaleDpi2
            fs = fs * scale
        End If
        wW = wW * scale
        hH = hH * scale
        xi = xi * scale
        yi = yi * scale

        mr = mr * scale
        md = md * scale
        fir = fir * scale
        sed = sed * scale
        sc = sc * scale

        fir = fir - sc
        sed = sed - sc
        wW = wW - sc * 2
        hH = hH - sc * 2
        If created4mRibbon Then
            shh = shh - sc * 2 * shh / sw
            sw = sw - sc * 2
        Else
            shh = shh - sc * 2 * shh / sw / scale
            sw = sw - sc * 2 / scale
        End If

        Dim bitmap As New Bitmap(sw, shh)
        Dim gg As Graphics = Graphics.FromImage(bitmap)

        Dim tempFile As String = IO.Path.GetTempFileName()
        Dim mf1 As New Imaging.Metafile(tempFile, gg.GetHdc, New Rectangle(0, 0, sw, shh), Imaging.MetafileFrameUnit.Pixel)
        Dim c1 As Color = Color.FromArgb(co)
        Dim c2 As Color = Color.FromArgb(co2)
        If co = co2 Then c2 = Color.White
        Dim SB As New SolidBrush(c1)
        Dim myPen As Pen
        If boldCircle Then
            myPen = New Pen(c1, 8 * scale)
        Else
            myPen = New Pen(c1, 4 * scale)
        End If
        Dim g As Graphics = Graphics.FromImage(mf1)
        g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias

        g.FillEllipse(SB, New Rectangle(xi, yi, wW, hH))
        g.DrawEllipse(myPen, New Rectangle(xi, yi, wW, hH))

        If noNum = False Then DrawDigits(g, len, num, s2d, s3d, mr, md, fs, fir, sed, scale, sc, boldCircle, boldNormal, fontName, c2)

        g.Save()
        g.Dispose()
        gg.ReleaseHdc()
        gg.Dispose()
        mf1.Dispose()
        bitmap.Dispose() : SB.Dispose() : myPen.Dispose()


        If delRng4CircledNum Then rng.Delete()

        Dim ips As Word.InlineShapes = rng.InlineShapes
        Dim ip As Word.InlineShape = ips.AddPicture(tempFile, False, True, rng)
        ' This canvas is square, so the given width is used as is and the height follows shh:sw.
        Dim width1 As Single = wdObj.CentimetersToPoints(width)

        ips = Nothing
        IO.File.Delete(tempFile)
        Try
            ip.LockAspectRatio = Microsoft.Office.Core.MsoTriState.msoTrue
            ip.Width = width1
            ip.Height = width1 * shh / sw
        Catch ex As Exception
        End Try
    End Sub

    Private Sub DrawDigitsSS(g As Graphics, len As Integer, num As String, aa As Single, s2d As Single, s3d As Single, mr As Single, md As Single, fs As Single, fx As Single, fy As Single, sd As Single, sc As Single, boldCircle As Boolean, boldNormal As Boolean, superScriptLoc As Integer, fontName As String, c2 As Color)
        Dim mFont As Font
        If len = 2 Then
            If s2d = 1 Then
                UpdateParams2DigitsSS(fs, fx, fy, sd, sc, boldCircle, superScriptLoc, aa)
                mFont = GetFont(boldNormal, fontName, fs)

                ' The transform stays on g after this method returns, so anything drawn on g
                ' afterwards is squeezed too.
                g.ScaleTransform(0.8, 1)
                g.DrawString(num, mFont, New SolidBrush(c2), New PointF(fx + mr, fy + md), StringFormat.GenericTypographic)
            Else
                mFont = GetFont(boldNormal, fontName, fs)
                g.DrawString(num, mFont, New SolidBrush(c2), New PointF(fx + mr, fy + md), StringFormat.GenericTypographic)
            End If
        ElseIf len = 3 Then
            If s3d = 1 Then
                UpdateParams3Digits1SS(fs, fx, fy, sd, sc, boldCircle, superScriptLoc, aa)
                mFont = GetFont(boldNormal, fontName, fs)

                g.ScaleTransform(0.6, 1)
                g.DrawString(num, mFont, New SolidBrush(c2), New PointF(fx + mr, fy + md), StringFormat.GenericTypographic)
            ElseIf s3d = 2 Then
                UpdateParams3Digits2SS(fs, fx, fy, sd, sc, boldCircle, superScriptLoc, aa)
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

    Private Sub UpdateParams3Digits2SS(ByRef fs As Single, ByRef fx As Single, ByRef fy As Single, sd As Single, sc As Single, boldCircle As Boolean, superScriptLoc As Integer, aa As Single)
        fs = 80
        fx = 49
        fy = IIf(superScriptLoc = 0, 49, 21)
        If boldCircle Then
            fx = fx + 1
            fy = fy + 1
        End If
        ' As in the drawing routines, the font size is scaled only when not created from the
        ' ribbon, while positions are always scaled.
        If created4mRibbon = False Then fs = fs * sd
        fx = fx * sd
        fy = fy * sd

        ' Factor 0.5 matches the 0.5 squeeze applied in DrawDigitsSS.
        fx = fx - sc / 0.5
        fy = fy - sc
        ' aa is an extra upward shift applied after scaling.
        fy = fy - aa

    End Sub

    Private Sub UpdateParams3Digits1SS(ByRef fs As Single, ByRef fx As Single, ByRef fy As Single, sd As Single, sc As Single, boldCircle As Boolean, superScriptLoc As Integer, aa As Single)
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

        ' Same rule as the two-digit case, with factor 0.6 to match the 0.6 squeeze in
        ' DrawDigitsSS.
        fx = fx - sc / 0.6
        fy = fy - sc
        fy = fy - aa
    End Sub

    Private Sub UpdateParams2DigitsSS(ByRef fs As Single, ByRef fx As Single, ByRef fy As Single, sd As Single, sc As Single, boldCircle As Boolean, superScriptLoc As Integer, aa As Single)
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

        ' DrawDigitsSS later squeezes the text to 0.8 of its width with ScaleTransform, which also
        ' scales x. So sc is divided by 0.8 first: 0.8 * (fx - sc / 0.8) = 0.8 * fx - sc, a net
        ' shift of exactly sc.
        fx = fx - sc / 0.8
        fy = fy - sc
        fy = fy - aa
    End Sub

End Class
