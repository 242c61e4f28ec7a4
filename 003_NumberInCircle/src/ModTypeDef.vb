' Holds the data types the program passes around for thesis template settings, captions, footnote
' numbering, shortcut keys and a wheel setup, plus a pass-phrase encryption helper and
' layered-window interop declarations. The settings classes are bare public fields, and the
' caption, TOC, normal, header, footer and heading classes inherit ThesisParaStyle, so each
' carries full paragraph formatting plus its own extra fields. TemplateSetup gathers the page,
' heading, caption, footnote, cross-reference and reference settings into one value.
' RijndaelSimple.Decrypt only reverses Encrypt when both get the same pass phrase, salt, iteration
' count, initialization vector and key size.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text

Public Module ModTypeDef

#Region "对话框数据结构ThesisParaStyle和ThesisParaStyle2"

    ''' <summary>
    ''' Inheriting ThesisParaStyle gives a caption setting the same font, spacing and indent fields,
    ''' with the same initial values, as a paragraph style; pos, chapterLevel and sepSymbol are
    ''' plain integers whose meaning comes from the code that reads them.
    ''' </summary>
    Public Class CaptionParams
        Inherits ThesisParaStyle
        Public lbl As String
        Public pos As Integer
        Public chapterLevel As Integer
        Public sepSymbol As Integer
        Public notInclLbl As Boolean
        Public lblTrailing As String
    End Class

    Public Class CaptionParamsForFigAndTab
        Inherits CaptionParams
        Public numTrailing As String
    End Class

    ''' <summary>
    ''' ThesisCaption holds a single instance of this type for equations, whereas it keeps
    ''' two-element arrays of the figure and table type.
    ''' </summary>
    Public Class CaptionParamsForEqu
        Inherits CaptionParams
        Public leftModifier As String
        Public rightModifier As String
    End Class

    Public Class BilinForFigAndTab
        Public isBilin As Boolean
        Public idxLbl1 As Integer
        Public delSpace As Boolean
    End Class

    Public Class PictureSize
        Public height As Decimal
        Public width As Decimal
    End Class

    ''' <summary>
    ''' The counts are Decimal, the type NumericUpDown.Value uses, so such a value can be stored
    ''' without conversion, while the two widths are Integer.
    ''' </summary>
    Public Class ThreeLineTable
        Public rowCnt As Decimal
        Public colCnt As Decimal
        Public thinRowNum As Decimal
        Public thinWidth As Integer
        Public thickWidth As Integer
    End Class

    Public Class ParaDelSpaces
        Public halfWidthSpace As Boolean
        Public fullWidthSpace As Boolean
        Public nonBreakSpace As Boolean
    End Class

    Public Class ParaClear
        Public space As Integer
        Public emptyPara As Integer
        Public punc As Integer
        Public alphaNumeric As Integer
        Public paraSign4Replace As String
    End Class

    Public Class CircleNum
        Public num As Decimal
        Public superScript As Boolean
        Public autoIncre As Boolean
        Public noNum As Boolean
        Public seqField As Boolean
        Public seqName As String
    End Class

    Public Class ShortCutKeysForBtns
        Public scQuickCap As String
        Public scFigCap As String
        Public scTabCap As String
        Public scEquCap As String
        Public scRecordRef As String
        Public scInsertRef As String
        Public scReturnLocB4Jump As String
        Public scEditRefs As String
        Public scInsertFootNote As String
        Public scRecordLoc As String
        Public scRecInsRng As String
    End Class

    ''' <summary>
    ''' Holds references to form controls, not copies of their values, so reading through an
    ''' instance sees each control's current state; every field is Nothing until assigned.
    ''' </summary>
    Public Class StyleInfoCtrls
        Public cboStyleName As ComboBox
        Public cboFontName As ComboBox
        Public cboFontSize As ComboBox
        Public chkFontBold As CheckBox
        Public chkFontItalic As CheckBox
        Public cboSpaceBeforeUnit As ComboBox
        Public cboSpaceAfterUnit As ComboBox
        Public cboLineSpacingUnit As ComboBox
        Public cboLeftIndentUnit As ComboBox
        Public cboFirstLineIndentUnit As ComboBox
        Public nudSpaceBeforeValue As NumericUpDown
        Public nudSpaceAfterValue As NumericUpDown
        Public nudLineSpacingValue As NumericUpDown
        Public nudLeftIndentValue As NumericUpDown
        Public nudFirstLineIndentValue As NumericUpDown
        Public nudFooterDistValue As NumericUpDown
        Public nudHeaderDistValue As NumericUpDown
        Public nudPageMarginTop As NumericUpDown
        Public nudPageMarginBottom As NumericUpDown
        Public nudPageMarginLeft As NumericUpDown
        Public nudPageMarginRight As NumericUpDown
    End Class

    Public Class ThesisMargins
        Public marginTop As Decimal
        Public marginBottom As Decimal
        Public marginLeft As Decimal
        Public marginRight As Decimal
    End Class

    Public Class ThesisPageLayout
        Public mirrorPage As Boolean
        Public topHoriLine As Boolean
        Public bottomHoriLine As Boolean
        Public topHoriLineWidth As Integer
        Public bottomHoriLineWidth As Integer
    End Class

    Public Class ThesisPageNum
        Public pageNumStyle4Fore As Integer
        Public pageNumStyle4Remainder As Integer
        Public pageNumLoc As Integer
        Public contentsWithoutPage As Boolean
    End Class

    Public Class ThesisTemplateComponents
        Public coverAdded As Boolean
        Public prefaceAdded As Boolean
        Public abstractChsAdded As Boolean
        Public abstractEngAdded As Boolean
        Public contentsAdded As Boolean
        Public chapSecAdded As Boolean
        Public refsAdded As Boolean
        Public appendixAdded As Boolean
    End Class

    Public Class ThesisChapSec
        Public headingNumIncluded As Boolean
        Public chapterCount As Decimal
        Public headingLvl As Integer
        Public delBlackDot As Boolean
        Public headingBold As Boolean
        Public chapAlignMiddle As Boolean
        Public chapStartAtZero As Boolean
    End Class

    ''' <summary>
    ''' Only this class has field initializers: a new instance starts with alignment 3, both indent
    ''' values 0 and both indent units 4, and every subclass inherits those starting values;
    ''' fontSize is a String here.
    ''' </summary>
    Public Class ThesisParaStyle
        Public styleName As String
        Public fontName As String
        Public fontSize As String
        Public fontBold As Boolean = False
        Public fontItalic As Boolean = False
        Public fontUnderline As Boolean = False
        Public alignment As Integer = 3
        Public spaceBeforeValue As Decimal
        Public spaceAfterValue As Decimal
        Public lineSpacingValue As Decimal
        Public leftIndentValue As Decimal = 0
        Public firstLineIndentValue As Decimal = 0
        Public spaceBeforeUnit As Integer
        Public spaceAfterUnit As Integer
        Public lineSpacingUnit As Integer
        Public leftIndentUnit As Integer = 4
        Public firstLineIndentUnit As Integer = 4
    End Class

    ''' <summary>
    ''' Same fields as ThesisParaStyle, but fontSize is a Single and nothing is initialized, so a
    ''' new instance has Nothing strings, False flags and 0 for every number, alignment and indent
    ''' units included.
    ''' </summary>
    Public Class ThesisParaStyle2
        Public styleName As String
        Public fontName As String
        Public fontSize As Single
        Public fontBold As Boolean
        Public fontItalic As Boolean
        Public fontUnderline As Boolean
        Public alignment As Integer
        Public spaceBeforeValue As Decimal
        Public spaceAfterValue As Decimal
        Public lineSpacingValue As Decimal
        Public leftIndentValue As Decimal
        Public firstLineIndentValue As Decimal
        Public spaceBeforeUnit As Integer
        Public spaceAfterUnit As Integer
        Public lineSpacingUnit As Integer
        Public leftIndentUnit As Integer
        Public firstLineIndentUnit As Integer
    End Class

    Public Class ThesisTocStyle
        Inherits ThesisParaStyle
    End Class

    Public Class ThesisNormalStyle
        Inherits ThesisParaStyle
    End Class

    Public Class ThesisHeaderStyle
        Inherits ThesisParaStyle
        Public headerDistValue As Decimal
    End Class

    Public Class ThesisFooterStyle
        Inherits ThesisParaStyle
        Public footerDistValue As Decimal
    End Class

    Public Class ThesisHeadingStyle
        Inherits ThesisParaStyle
        Public dispOnlySelf As Boolean
        Public modiOnlySelf As Boolean
        Public numStyle As Integer
        Public leftModi As String
        Public rightModi As String
        Public mosLM As Boolean
        Public mosRM As Boolean
    End Class

    Public Class ThesisCaption
        Public capParsForFigCur As Integer
        Public capParsForTabCur As Integer
        ''' <summary>
        ''' With VB upper bounds, each array has two elements, indices 0 and 1, both Nothing until
        ''' created; capParsForEqu and the two bilin objects are Nothing too, so all must be
        ''' assigned before their fields are read.
        ''' </summary>
        Public capParsForFig(1) As CaptionParamsForFigAndTab
        Public capParsForTab(1) As CaptionParamsForFigAndTab
        Public capParsForEqu As CaptionParamsForEqu
        Public bilinForFig As BilinForFigAndTab
        Public bilinForTab As BilinForFigAndTab
        Public autoCaption As Boolean
        Public chapNumLegal As Boolean
        Public autoCapLvl As Boolean
        Public autoCapUpdate As Boolean
    End Class

    Public Class ThesisFootNotes
        Public fnIndent As Boolean
        Public fnSepIndent As Boolean
        Public numberStyle As String
        Public numberRule As Integer
        Public fnSBV As Decimal
        Public fnSBU As Integer
        Public fontName As String
        Public fontSizeNormal As String
        Public fontSizeFootnote As String
        Public superScriptNormal As Boolean
        Public superScriptFootnote As Boolean
        Public circleColor As Integer
        Public numberColor As Integer
        Public numberDisplay As Decimal
        Public moveRight As Decimal
        Public moveDown As Decimal
        Public shrink2Digits As Decimal
        Public shrink3Digits As Decimal
        Public shrinkCircle As Decimal
        Public inverse As Boolean
        Public largeCircle As Boolean
        Public longCircle As Boolean
        Public doubleCircle As Boolean
        Public fillTens As Boolean
        Public fillHundreds As Boolean
        Public boldCircle As Boolean
        Public boldNormal As Boolean
        Public superScriptLoc As Integer
    End Class

    Public Class ThesisCrossRefs
        Public autoInsertRef As Boolean
        Public formatSettings As Integer
        Public figCapCRheadText As String
        Public figCapCRendText As String
        Public tabCapCRheadText As String
        Public tabCapCRendText As String
        Public equCapCRheadText As String
        Public equCapCRendText As String
    End Class

    Public Class ThesisRefs
        Public refStyleNormal As Boolean
        Public refListPara As Boolean
        Public autoMergeConsecRefs As Boolean
        Public autoPopRefTypeOptions As Boolean
    End Class

    ''' <summary>
    ''' Wraps RijndaelManaged in CBC mode with a key derived from a pass phrase through
    ''' Rfc2898DeriveBytes; text goes in as UTF-8 and comes out as Base64, and Decrypt undoes these
    ''' steps in reverse order.
    ''' </summary>
    Public Class RijndaelSimple

        Public Shared Function Encrypt(plainText As String, passPhrase As String, saltValue As String, passwordIterations As Integer, initVector As String, keySize As Integer) As String
            ' ASCII makes each character one byte and turns any non-ASCII character into '?'; with
            ' the default 128-bit block, the IV string must be 16 characters or CreateEncryptor
            ' throws.
            Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
            Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)
            Dim plainTextBytes As Byte() = Encoding.UTF8.GetBytes(plainText)
            ' The same pass phrase, salt and iteration count always derive the same bytes, which
            ' is what lets Decrypt rebuild the key; a salt shorter than 8 bytes makes this
            ' constructor throw.
            Dim password As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)
            ' keySize is in bits: 256 gives CInt(256 / 8) = 32 key bytes and 128 gives 16; only
            ' 128, 192 or 256 yield a key length Rijndael accepts.
            Dim keyBytes As Byte() = password.GetBytes(CInt(keySize / 8))
            Dim symmetricKey As New RijndaelManaged()
            ' Padding stays at the default PKCS7, so output is rounded up to whole 16-byte blocks:
            ' a 5-byte plaintext becomes 16 cipher bytes (24 Base64 characters), and a 16-byte one
            ' becomes 32.
            symmetricKey.Mode = CipherMode.CBC
            Dim encryptor As ICryptoTransform = symmetricKey.CreateEncryptor(keyBytes, initVectorBytes)
            Dim memoryStream As MemoryStream = New MemoryStream()
            Dim cryptoStream As CryptoStream = New CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write)
            cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length)
            ' FlushFinalBlock pads and writes the last block; calling ToArray before it would
            ' leave that block out.
            cryptoStream.FlushFinalBlock()
            Dim cipherTextBytes As Byte() = memoryStream.ToArray()
            memoryStream.Close()
            cryptoStream.Close()
            Dim cipherText As String = Convert.ToBase64String(cipherTextBytes)
            Return cipherText
        End Function

        Public Shared Function Decrypt(cipherText As String, passPhrase As String, saltValue As String, passwordIterations As Integer, initVector As String, keySize As Integer) As String
            Dim initVectorBytes As Byte() = Encoding.ASCII.GetBytes(initVector)
            Dim saltValueBytes As Byte() = Encoding.ASCII.GetBytes(saltValue)
            ' Convert.FromBase64String throws FormatException when the text is not valid Base64.
            Dim cipherTextBytes As Byte() = Convert.FromBase64String(cipherText)
            Dim password As Rfc2898DeriveBytes = New Rfc2898DeriveBytes(passPhrase, saltValueBytes, passwordIterations)
            Dim keyBytes As Byte() = password.GetBytes(CInt(keySize / 8))
            Dim symmetricKey As New RijndaelManaged()
            symmetricKey.Mode = CipherMode.CBC
            Dim decryptor As ICryptoTransform = symmetricKey.CreateDecryptor(keyBytes, initVectorBytes)
            Dim memoryStream As MemoryStream = New MemoryStream(cipherTextBytes)
            Dim cryptoStream As CryptoStream = New CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read)
            ' VB bounds make this Length + 1 bytes, enough for the plaintext because removing
            ' padding only shrinks it.
            Dim plainTextBytes(cipherTextBytes.Length) As Byte
            ' A mismatched pass phrase, salt, IV or key size often surfaces here as a
            ' CryptographicException over invalid padding rather than as garbled text.
            Dim decryptedByteCount As Integer = cryptoStream.Read(plainTextBytes, 0, plainTextBytes.Length)
            memoryStream.Close()
            cryptoStream.Close()
            ' Only decryptedByteCount bytes are decoded, so the unused tail of the buffer never
            ' reaches the string.
            Dim plainText As String = Encoding.UTF8.GetString(plainTextBytes, 0, decryptedByteCount)
            Return plainText
        End Function
    End Class

    ''' <summary>
    ''' Declarations for showing a per-pixel-alpha bitmap on a WS_EX_LAYERED window: the bitmap is
    ''' selected into a memory DC from CreateCompatibleDC and pushed to the window with
    ''' UpdateLayeredWindow.
    ''' </summary>
    Public Class Win32
        Public Const ULW_COLORKEY As Integer = 1
        Public Const ULW_ALPHA As Integer = 2
        Public Const ULW_OPAQUE As Integer = 4
        Public Const AC_SRC_OVER As Byte = 0
        Public Const AC_SRC_ALPHA As Byte = 1
        Public Const WS_EX_LAYERED As Integer = 524288
        Public Const WM_NCHITTEST As Integer = 132

        ''' <summary>
        ''' SetLastError lets Marshal.GetLastWin32Error give the reason when this returns False;
        ''' Point and Size in this signature bind to the nested structures below, not System.Drawing
        ''' types.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="UpdateLayeredWindow", ExactSpelling:=True, SetLastError:=True)> _
        Public Shared Function UpdateLayeredWindow(hwnd As IntPtr, hdcDst As IntPtr, ByRef pptDst As Point, ByRef psize As Size, hdcSrc As IntPtr, ByRef pprSrc As Point, crKey As Integer, ByRef pblend As BLENDFUNCTION, dwFlags As Integer) As Boolean
        End Function

        <DllImport("user32.dll", EntryPoint:="GetDC", ExactSpelling:=True, SetLastError:=True)> _
        Public Shared Function GetDC(hWnd As IntPtr) As IntPtr
        End Function

        ''' <summary>
        ''' A DC from GetDC goes back through ReleaseDC, while one from CreateCompatibleDC is freed
        ''' with DeleteDC instead.
        ''' </summary>
        <DllImport("user32.dll", EntryPoint:="ReleaseDC", ExactSpelling:=True)> _
        Public Shared Function ReleaseDC(hWnd As IntPtr, hDC As IntPtr) As Integer
        End Function

        <DllImport("gdi32.dll", EntryPoint:="CreateCompatibleDC", ExactSpelling:=True, SetLastError:=True)> _
        Public Shared Function CreateCompatibleDC(hDC As IntPtr) As IntPtr
        End Function

        <DllImport("gdi32.dll", EntryPoint:="DeleteDC", ExactSpelling:=True, SetLastError:=True)> _
        Public Shared Function DeleteDC(hDC As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' SelectObject returns the previously selected object; GDI expects it to be selected back
        ''' before DeleteDC, and a bitmap still selected into a DC must not be passed to
        ''' DeleteObject.
        ''' </summary>
        <DllImport("gdi32.dll", EntryPoint:="SelectObject", ExactSpelling:=True)> _
        Public Shared Function SelectObject(hDC As IntPtr, hObject As IntPtr) As IntPtr
        End Function

        <DllImport("gdi32.dll", EntryPoint:="DeleteObject", ExactSpelling:=True, SetLastError:=True)> _
        Public Shared Function DeleteObject(hObject As IntPtr) As Boolean
        End Function

        Public Structure Point
            Public x As Integer
            Public y As Integer

            Public Sub New(x As Integer, y As Integer)
                Me.x = x
                Me.y = y
            End Sub
        End Structure

        Public Structure Size
            Public cx As Integer
            Public cy As Integer

            Public Sub New(cx As Integer, cy As Integer)
                Me.cx = cx
                Me.cy = cy
            End Sub
        End Structure

        ''' <summary>
        ''' Pack 1 with Blue, Green, Red, Alpha order matches the in-memory byte order of a 32-bit
        ''' pixel on little-endian Windows.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure ARGB
            Public Blue As Byte
            Public Green As Byte
            Public Red As Byte
            Public Alpha As Byte
        End Structure

        ''' <summary>
        ''' The four bytes map in order onto the native BLENDFUNCTION: BlendOp takes AC_SRC_OVER,
        ''' AlphaFormat takes AC_SRC_ALPHA for per-pixel alpha, and SourceConstantAlpha scales the
        ''' whole image from 0 to 255.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential, Pack:=1)> _
        Public Structure BLENDFUNCTION
            Public BlendOp As Byte
            Public BlendFlags As Byte
            Public SourceConstantAlpha As Byte
            Public AlphaFormat As Byte
        End Structure
    End Class

    ''' <summary>
    ''' Both lists start as Nothing, and copying this structure copies only the list references, so
    ''' the copies change the same lists.
    ''' </summary>
    Public Structure ParsedSCkey
        Public modifiers As List(Of UShort)
        Public keys As List(Of UShort)
    End Structure

    Public Structure PlanetWheelSetup
        Public wheelTypeName As String
        Public planetSize As Integer
        Public planetOrient As Integer
        Public orbitSize As Integer
        Public planetColor As Integer
        Public orbitColor As Integer
        Public showLetter As Boolean
        Public showOrbit As Boolean
        ''' <summary>
        ''' Starts as Nothing and, like the lists in ParsedSCkey, is shared between copies of the
        ''' structure.
        ''' </summary>
        Public listSCkeys As List(Of String())
    End Structure

    ''' <summary>
    ''' Every style and settings field is a class reference, so a new TemplateSetup holds Nothing
    ''' throughout, and assigning one TemplateSetup to another shares the style objects: editing
    ''' heading1Style through the copy changes the original.
    ''' </summary>
    Public Structure TemplateSetup
        Public caption As String '模板注释
        'Title、Heading 1-9、TOC 1-9、Normal、Footer的结构体
        Public heading1Style As ThesisHeadingStyle
        Public heading2Style As ThesisHeadingStyle
        Public heading3Style As ThesisHeadingStyle
        Public heading4Style As ThesisHeadingStyle
        Public heading5Style As ThesisHeadingStyle
        Public heading6Style As ThesisHeadingStyle
        Public heading7Style As ThesisHeadingStyle
        Public heading8Style As ThesisHeadingStyle
        Public heading9Style As ThesisHeadingStyle
        Public tocLvl As Integer '目录级数
        ''' <summary>
        ''' Has no declared size and stays Nothing until an array is assigned; nothing here ties its
        ''' length to tocLvl.
        ''' </summary>
        Public tocStyles() As ThesisTocStyle
        Public normalStyle As ThesisNormalStyle '正文格式
        Public headerStyle As ThesisHeaderStyle '页眉格式
        Public footerStyle As ThesisFooterStyle '页脚格式
        Public refsListStyle As ThesisParaStyle '参考文献格式
        Public appendixHeadStyle As ThesisHeadingStyle '附录标题格式
        Public thesisMargins As ThesisMargins '页边距设置
        Public pageLayout As ThesisPageLayout '页面排版设置
        Public pageNum As ThesisPageNum '页码设置
        Public templateComponents As ThesisTemplateComponents '模板组成部分
        Public chapSec As ThesisChapSec '章节级别设置
        Public thesisCaption As ThesisCaption '题注
        Public thesisFootNotes As ThesisFootNotes '脚注
        Public thesisCrossRefs As ThesisCrossRefs '交叉引用
        Public thesisRefs As ThesisRefs '参考文献
        Public threeLineTab As ThreeLineTable '三线表
    End Structure


    ''' <summary>
    ''' Holds the same three flags as ThesisHeadingStyle, but as a value type, so a copy gets its
    ''' own flags instead of sharing them.
    ''' </summary>
    Public Structure ThesisHeadingMOS
        Public modiOnlySelf As Boolean '只修改标题本身格式
        Public mosLM As Boolean '标题左缩进单位为MOS
        Public mosRM As Boolean '标题首行缩进单位为MOS
    End Structure

#End Region

End Module
