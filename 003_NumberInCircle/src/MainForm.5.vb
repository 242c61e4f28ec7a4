Option Strict On  'The default is Off
Option Explicit On 'The default is On
Option Infer Off   'The default is Off

Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.Win32

Imports System.Resources
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Net


Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    'curDir: directory of the user guide files

    Private Function DrawerOpenPrepared(ByRef ArrFontNames As Word.FontNames, ByVal showMsg As Boolean) As Boolean

        ' Attaches to an already running editor instance through the running-object table and, on
        ' success, stores it in the shared wdObj field, which later calls reuse. It then fills
        ' ArrFontNames, WordLanguage and WordVersion and brings the window forward. The result is
        ' True only when an instance is found, has at least one open document and the final COM
        ' calls succeed. Every failure returns False and shows a message only when showMsg is
        ' True.
        Dim wdDocs As Word.Documents = Nothing

        ' Each branch tries a primary ProgID first and a fallback second. A COMException or
        ' NotImplementedException from the first attempt moves on to the fallback. An
        ' InvalidCastException ends the method at once.
        If wpsVersion Then
            Try
                ' GetActiveObject throws when no instance of that ProgID is registered as running.
                ' The DirectCast then throws InvalidCastException when the object does not expose
                ' the Word.Application interface.
                wdObj = DirectCast(Marshal.GetActiveObject("KWPS.Application"), Word.Application)
                wdObj.ScreenUpdating = True
                wdDocs = wdObj.Documents
            Catch ex As Exception When TypeOf ex Is COMException OrElse TypeOf ex Is NotImplementedException
                Try
                    wdObj = DirectCast(Marshal.GetActiveObject("WPS.Application"), Word.Application)
                    wdObj.ScreenUpdating = True
                    wdDocs = wdObj.Documents
                Catch ex2 As Exception When TypeOf ex2 Is COMException OrElse TypeOf ex2 Is NotImplementedException
                    If showMsg Then
                        ShowMsgDrawerNotWorkProperly()
                    End If

                    Return False
                Catch ex3 As InvalidCastException
                    If showMsg Then
                        ShowMsgInterfaceCaseException(ex3.Message)
                    End If

                    Return False
                End Try
            Catch ex As InvalidCastException
                If showMsg Then
                    ShowMsgInterfaceCaseException(ex.Message)
                End If

                Return False
            End Try
        Else
            Try
                wdObj = DirectCast(Marshal.GetActiveObject("Word.Application"), Word.Application)
                wdObj.ScreenUpdating = True
                wdDocs = wdObj.Documents
            Catch ex As Exception When TypeOf ex Is COMException OrElse TypeOf ex Is NotImplementedException
                Try
                    wdObj = DirectCast(Marshal.GetActiveObject("Word.Application.16"), Word.Application)
                    wdObj.ScreenUpdating = True
                    wdDocs = wdObj.Documents
                Catch ex2 As Exception When TypeOf ex2 Is COMException OrElse TypeOf ex2 Is NotImplementedException
                    If showMsg Then
                        ShowMsgDrawerNotWorkProperly()
                    End If

                    Return False
                Catch ex3 As InvalidCastException
                    If showMsg Then
                        ShowMsgInterfaceCaseException(ex3.Message)
                    End If

                    Return False
                End Try
            Catch ex As InvalidCastException
                If showMsg Then
                    ShowMsgInterfaceCaseException(ex.Message)
                End If

                Return False
            End Try
        End If

        ' With no open documents there is nothing to work on, so this case is treated like a
        ' missing instance. A Documents count of 0 gives the same message as a failed attach.
        If wdDocs.Count <> 0 Then
            'Part I: Prepare the style
            If Not wpsVersion Then
                ' Reading Selection.Style works only as a probe. If the document cannot be edited,
                ' the COM call throws and the method stops before any field is changed. The probe
                ' runs only when wpsVersion is False.
                Dim ttStyle As Object
                Try
                    ttStyle = wdObj.Selection.Style
                Catch ex As COMException
                    If showMsg Then
                        ShowMsgDocNotEditable()
                    End If

                    Return False
                End Try
            End If

            Try
                ' ArrFontNames is ByRef, so the caller's variable receives the live FontNames
                ' collection only on this success path. On every False return it keeps its earlier
                ' value.
                ArrFontNames = wdObj.FontNames
                WordLanguage = CType(wdObj.Language, Word.WdLanguageID)
                WordVersion = wdObj.Version
                ' ActivateWdObj may return early when the form was created from a ribbon. The
                ' maximize and Activate calls below still run in every case.
                ActivateWdObj(wdObj)
                wdObj.ActiveWindow.WindowState = Word.WdWindowState.wdWindowStateMaximize
                wdObj.ActiveWindow.Activate()
                Return True
            Catch ex As Exception
                If showMsg Then
                    Dim caption As Object = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
                    TadShowMsg(ex.Message, CStr(caption), MessageBoxButtons.OK, MessageBoxIcon.Exclamation, Nothing)
                End If

                Return False
            End Try
        Else
            If showMsg Then
                ShowMsgDrawerNotWorkProperly()
            End If

            Return False
        End If

    End Function

    ''' <summary>
    ''' Scans all processes that have a main window and returns the first one whose title starts
    ''' with the active document's name. Any process matches on title alone. IntPtr.Zero means no
    ''' match was found.
    ''' </summary>
    Private Function GetWdObjMainWindowHandle(ByVal wdObj As Word.Application) As IntPtr

        Dim proc As Process
        Dim winTitle As String

        For Each proc In Process.GetProcesses()

            ' For an IntPtr, Nothing is IntPtr.Zero, so processes without a main window are
            ' skipped.
            If proc.MainWindowHandle <> Nothing Then
                winTitle = proc.MainWindowTitle
                Try
                    If winTitle.StartsWith(wdObj.ActiveDocument.Name) Then
                        Return proc.MainWindowHandle
                    End If
                Catch ex As COMException
                    Return IntPtr.Zero
                End Try
            End If
        Next

        Return IntPtr.Zero
    End Function

    ''' <summary>
    ''' Sends a serial number, add-in location and misc value to the trial-check page. strs must
    ''' hold at least three elements. The result is False when the server answers exactly "0" and
    ''' True for any other body, including an empty one.
    ''' </summary>
    Private Function AppWdObj(ByVal strs As String()) As Boolean

        Dim snumber As String = strs(0)
        Dim addinLoc As String = strs(1)
        Dim misc As String = strs(2)
        Dim url As String
        url = urlHome & "/interaction_nic/CheckWebData4Trial.asp" & "?Requester=NumberInCircle"
        url = url & "&SerialNumber=" & snumber
        url = url & "&WordTWpsF=" & addinLoc
        url = url & "&Misc=" & misc

        Dim webReq As WebRequest = WebRequest.Create(url)
        ' Timeout is in milliseconds, so each attempt waits at most one second for a response.
        webReq.Timeout = 1000

        Try
            Dim webRsp As HttpWebResponse = CType(webReq.GetResponse, HttpWebResponse)
            Dim responseStream As IO.Stream = webRsp.GetResponseStream
            Dim sr As New IO.StreamReader(responseStream)
            Dim returnstring As String = sr.ReadToEnd
            sr.Close()
            responseStream.Close()
            webRsp.Close()

            Select Case returnstring
                Case "0"
                    'ingoreLed authorization
                    UpdateMruXmlFileFnsbW("l")

                    Return False

                Case Else
                    ' numTries4ChkData is shared with the other check methods and is reset to 5
                    ' only here on success. The "0" branch leaves it unchanged.
                    numTries4ChkData = 5

                    Return True
            End Select

        Catch ex As WebException
            ' Retry works by recursion. If numTries4ChkData is 5 on entry and every request fails,
            ' it falls 5→4→3→2→1→0 over five attempts with a 500 ms pause after each. The message
            ' then appears once and False is returned. Exceptions other than WebException are not
            ' caught here and reach the caller.
            numTries4ChkData -= 1
            Thread.Sleep(500)
            If numTries4ChkData > 0 Then
                Return AppWdObj(strs)
            Else
                ShowMsg4ChkData4TrialException()
                Return False
            End If
        End Try

    End Function

    ''' <summary>
    ''' Same request, result rule and retry pattern as AppWdObj, but sent to the purchase-check
    ''' page. strs needs four elements: serial, serial type, add-in location and the value sent as
    ''' Misc. The final failure shows the purchase-check message.
    ''' </summary>
    Private Function ApWdObj(ByVal strs As String()) As Boolean

        Dim snumber As String = strs(0)
        Dim snType As String = strs(1)
        Dim addinLoc As String = strs(2)
        Dim wdObjdefaultTemplate As String = strs(3)

        Dim url As String
        url = urlHome & "/interaction_nic/CheckWebData4Purch.asp" & "?Requester=NumberInCircle"
        url = url & "&SerialNumber=" & snumber
        url = url & "&SnType=" & snType
        url = url & "&WordTWpsF=" & addinLoc
        url = url & "&Misc=" & wdObjdefaultTemplate

        Dim webReq As WebRequest = WebRequest.Create(url)
        webReq.Timeout = 1000

        Try
            Dim webRsp As HttpWebResponse = CType(webReq.GetResponse, HttpWebResponse)
            Dim responseStream As IO.Stream = webRsp.GetResponseStream()
            Dim sr As New IO.StreamReader(responseStream)
            Dim returnString As String = sr.ReadToEnd()
            sr.Close()
            responseStream.Close()
            webRsp.Close()

            Select Case returnString
                Case "0"
                    'ingoreLed authorization
                    UpdateMruXmlFileFnsbW("l")

                    Return False

                Case Else
                    numTries4ChkData = 5

                    Return True
            End Select

        Catch ex As WebException
            numTries4ChkData -= 1
            Thread.Sleep(500)
            If numTries4ChkData > 0 Then
                Return ApWdObj(strs)
            Else
                ShowMsg4ChkData4PurchException()
                Return False
            End If
        End Try

    End Function

    ''' <summary>
    ''' Gives focus back to the window saved in fgHwndB4PopUp. It does nothing while that handle is
    ''' IntPtr.Zero.
    ''' </summary>
    Private Sub ActivateFgWndB4PopUp()
        If fgHwndB4PopUp <> Nothing Then
            SetForegroundWindow(fgHwndB4PopUp)
        End If

    End Sub

    ''' <summary>
    ''' Activates the passed instance without any guard, so a Nothing argument throws.
    ''' </summary>
    Friend Sub ActivateWdObj3(ByVal wdObj As Word.Application)
        wdObj.Activate()

    End Sub

    ''' <summary>
    ''' Uses the shared wdObj field rather than a parameter and does nothing before an instance has
    ''' been attached.
    ''' </summary>
    Friend Sub ActivateWdObj4()
        If Not IsNothing(wdObj) Then
            wdObj.Activate()
        End If

    End Sub

    Friend Sub ActivateWdObj2(ByVal wdObj As Word.Application)
        'To avoid PopUp disappear when user clicks control
        If created4mRibbon Then
            Exit Sub
        End If

        ' The saved foreground window is restored first so that the following Activate applies to
        ' it. Without a saved handle the instance is not activated at all.
        If fgHwndB4PopUp <> Nothing Then
            SetForegroundWindow(fgHwndB4PopUp)
            wdObj.Activate()
        End If

    End Sub

    ''' <summary>
    ''' A ribbon-created form uses the object model directly. The Word ribbon path activates the
    ''' application, and the other ribbon path activates its active window. Every other case finds
    ''' the top-level window by class name and title and forces it to the foreground.
    ''' </summary>
    Friend Sub ActivateWdObj(ByVal wdObj As Word.Application)

        If created4mWordRibbon Then
            wdObj.Activate()
            Exit Sub

        ElseIf created4mWpsRibbon Then
            wdObj.ActiveWindow.Activate()
            Exit Sub

        End If

        Try
            Dim strCap As String = wdObj.ActiveWindow.Caption
            Dim handle As IntPtr

            If wpsVersion Then
                ' A trailing "*" drops the last two characters. A caption of "Doc1 *" becomes
                ' "Doc1", which matches the main window title built below.
                If strCap.EndsWith("*") Then
                    strCap = strCap.Substring(0, strCap.Length - 2)
                End If
                ' Six class name and title suffix combinations are tried in a fixed order, and the
                ' first nonzero handle wins. If all of them fail, handle stays IntPtr.Zero and is
                ' still passed to SetForegroundWindow.
                handle = FindWindow("QWidget", strCap & " - WPS Office")
                If handle = IntPtr.Zero Then
                    handle = FindWindow("OpusApp", strCap & " - WPS Office")
                End If

                If handle = IntPtr.Zero Then
                    handle = FindWindow("QWidget", strCap & " - WPS 2019")
                End If
                If handle = IntPtr.Zero Then
                    handle = FindWindow("OpusApp", strCap & " - WPS 2019")
                End If

                If handle = IntPtr.Zero Then
                    handle = FindWindow("QWidget", strCap & " - WPS 2016")
                End If
                If handle = IntPtr.Zero Then
                    handle = FindWindow("OpusApp", strCap & " - WPS 2016")
                End If
            Else
                handle = FindWindow("OpusApp", strCap & " - Word")
            End If

            SetForegroundWindow(handle)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same title-prefix scan as GetWdObjMainWindowHandle, but it returns the Process itself. A
    ''' COMException skips that process and the scan goes on. Nothing is returned when no title
    ''' matches.
    ''' </summary>
    Private Function GetWdAppProcess(ByVal wdObj As Word.Application) As Process

        Dim proc As Process
        Dim winTitle As String

        For Each proc In Process.GetProcesses()
            If proc.MainWindowHandle <> Nothing Then
                winTitle = proc.MainWindowTitle
                Try
                    If winTitle.StartsWith(wdObj.ActiveDocument.Name) Then
                        Return proc
                    End If
                Catch ex As COMException

                End Try
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a list number format in which "%n" stands for the number of heading level n. lvlNzb
    ''' is zero-based, so 0 means heading 1; values outside 0 to 8 throw on the hdStyle index. For
    ''' example, with lvlNzb = 2, no dispOnlySelf or mos flags, and RetrieveModi giving "" on the
    ''' left and "." on the right for each level, the result is "%1.%2.%3.".
    ''' </summary>
    Private Function GetHeadingNumFormatForLvlN(ByVal ttSetup As ModTypeDef.TemplateSetup, ByVal lvlNzb As Integer) As String

        Dim i As Integer
        Dim modiLeft As String, numFmt As String, modiRight As String
        Dim hdStyle(8) As ModTypeDef.ThesisHeadingStyle '0->8 for heading 1->9

        numFmt = ""
        hdStyle(0) = ttSetup.heading1Style : hdStyle(1) = ttSetup.heading2Style
        hdStyle(2) = ttSetup.heading3Style : hdStyle(3) = ttSetup.heading4Style
        hdStyle(4) = ttSetup.heading5Style : hdStyle(5) = ttSetup.heading6Style
        hdStyle(6) = ttSetup.heading7Style : hdStyle(7) = ttSetup.heading8Style
        hdStyle(8) = ttSetup.heading9Style

        ' A level marked dispOnlySelf shows only its own number and skips all parent levels.
        If Not hdStyle(lvlNzb).dispOnlySelf Then
            For i = 0 To lvlNzb
                If i < lvlNzb Then
                    ' mosLM and mosRM suppress a parent level's modifiers. The current level in
                    ' the Else branch always keeps both of its modifiers.
                    modiLeft = CStr(IIf(hdStyle(i).mosLM, "", RetrieveModi(hdStyle(i).leftModi)))
                    modiRight = CStr(IIf(hdStyle(i).mosRM, "", RetrieveModi(hdStyle(i).rightModi)))
                    ' A parent is dropped when the level just below it shows only itself. With
                    ' lvlNzb = 2 and heading 2 marked dispOnlySelf, level 0 is skipped, giving
                    ' "%2" then "%3" plus modifiers.
                    If (lvlNzb > 1 AndAlso i < lvlNzb - 1 AndAlso hdStyle(i + 1).dispOnlySelf) Then
                        Continue For
                    End If
                    numFmt = numFmt & modiLeft & "%" & (i + 1) & modiRight

                Else ' i = lvlNzb {the current lvlNzb}
                    modiLeft = RetrieveModi(hdStyle(i).leftModi)
                    modiRight = RetrieveModi(hdStyle(i).rightModi)

                    numFmt = numFmt & modiLeft & "%" & (i + 1) & modiRight

                End If
            Next
        Else
            modiLeft = RetrieveModi(hdStyle(lvlNzb).leftModi)
            modiRight = RetrieveModi(hdStyle(lvlNzb).rightModi)
            numFmt = modiLeft & "%" & (lvlNzb + 1) & modiRight

        End If

        Return numFmt
    End Function

    ''' <summary>
    ''' A legal-numbering flag overrides numStyle entirely. Otherwise the single-argument overload
    ''' maps the code.
    ''' </summary>
    Private Function GetHeadingNumStyle(ByVal numStyle As Integer, ByVal numLegal As Boolean) As Word.WdListNumberStyle
        If numLegal Then
            Return Word.WdListNumberStyle.wdListNumberStyleLegal
        Else
            Return GetHeadingNumStyle(numStyle)
        End If
    End Function


    ''' <summary>
    ''' Codes 0 to 6 map to specific styles. Every other value, including negatives, falls to the
    ''' Case Else style.
    ''' </summary>
    Private Function GetHeadingNumStyle(ByVal numStyle As Integer) As Word.WdListNumberStyle
        Select Case numStyle
            Case 0 : Return Word.WdListNumberStyle.wdListNumberStyleArabic ' i.e. 0
            Case 1 : Return Word.WdListNumberStyle.wdListNumberStyleNumberInCircle
            Case 2 : Return Word.WdListNumberStyle.wdListNumberStyleUppercaseRoman
            Case 3 : Return Word.WdListNumberStyle.wdListNumberStyleLowercaseRoman
            Case 4 : Return Word.WdListNumberStyle.wdListNumberStyleUppercaseLetter
            Case 5 : Return Word.WdListNumberStyle.wdListNumberStyleLowercaseLetter
            Case 6 : Return Word.WdListNumberStyle.wdListNumberStyleSimpChinNum3
            Case Else : Return Word.WdListNumberStyle.wdListNumberStyleSimpChinNum2
        End Select
    End Function

    ''' <summary>
    ''' tsmiSelected2 is hidden only when enVersion is set. The other two items are hidden in every
    ''' case.
    ''' </summary>
    Private Sub HideTsmisCmsNotifyIcon()

        If enVersion Then
            tsmiSelected2.Visible = False
        End If

        tsmiCircledNum.Visible = False
        tsmiLidLogin.Visible = False
    End Sub

    ''' <summary>
    ''' Gives the display scale as the physical vertical resolution of the desktop device context
    ''' divided by the primary screen height that the framework reports. For example, 1440 / 960
    ''' gives 1.5.
    ''' </summary>
    Friend Function GetScreenScale2() As Single
        Dim g As Graphics = Graphics.FromHwnd(IntPtr.Zero)
        Dim desktop As IntPtr = g.GetHdc
        Dim physicalScreenHeight As Integer = GetDeviceCaps(desktop, DeviceCap.DESKTOPVERTRES)
        ' The HDC must be released before the Graphics is disposed. Both are released before the
        ' screen height is read.
        g.ReleaseHdc(desktop)
        g.Dispose()
        Dim logicalScreenHeight As Integer = Screen.PrimaryScreen.Bounds.Height

        Return CSng(physicalScreenHeight / logicalScreenHeight) ': 1.5 (150%) 1.25 (125%) 1.0 (100%)
    End Function
    Private Function GetScreenScale() As Single

        Using graphic As Graphics = Graphics.FromHwnd(IntPtr.Zero)

            ' DpiX of 144 gives 144 / 96 = 1.5.
            Return graphic.DpiX / 96  '96 pixels per logical inch
        End Using
    End Function

    ''' <summary>
    ''' Scales a design size by the scaleDpi field. With scaleDpi = 1.25, a width of 400 becomes
    ''' 500. CInt rounds half to even, so 2.5 becomes 2.
    ''' </summary>
    Friend Function GetFormSizeWithDpiScale(ByVal w As Integer, ByVal h As Integer) As Size
        Dim thisW As Integer = CInt(w * scaleDpi)
        Dim thisH As Integer = CInt(h * scaleDpi)

        Return New Size(thisW, thisH)
    End Function
    ''' <summary>
    ''' The tutorial page differs by enVersion. A failure to start the browser is shown as an error
    ''' owned by this form instead of being thrown.
    ''' </summary>
    Private Sub tsmiVideos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmiVideos.Click
        Try
            If enVersion Then
                System.Diagnostics.Process.Start("https://www.addinvendor.example/prod_nic/en/videos/tutorials.html")
            Else
                System.Diagnostics.Process.Start("https://www.addinvendor.example/prod_nic/ch/videos/tutorials.html")
            End If
        Catch ex As Exception
            Dim caption As Object = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
            TadShowMsg(ex.Message, CStr(caption), MessageBoxButtons.OK, MessageBoxIcon.Error, Me)
        End Try

    End Sub

    Private Sub tsmiUserMannual_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsmiUserMannual.Click
        Dim helpDocName As String
        ' The file name starts with a backslash, so curDir is expected to have no trailing
        ' separator. A curDir of X gives X\NIC_Help.pdf.
        helpDocName = If(enVersion, "\NIC_en_Help.pdf", "\NIC_Help.pdf")

        Dim helpDocPath As String = curDir & helpDocName
        If System.IO.File.Exists(helpDocPath) Then
            ' Process.Start opens the PDF with whatever handler the shell has registered for that
            ' file type.
            Call Process.Start(helpDocPath)
        Else
            TadShowMsg(My.Resources.TadStrings.msgFailed2FineHelpDoc & vbCrLf & helpDocPath, _
                       My.Resources.TadStrings.msgInfoWord, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Same trial-check request, result rule and shared retry counter as AppWdObj. Retries recurse
    ''' into this method. strs needs three elements.
    ''' </summary>
    Private Function EppWdObj(ByVal strs As String()) As Boolean

        Dim snumber As String = strs(0)
        Dim addinLoc As String = strs(1)
        Dim misc As String = strs(2)

        Dim url As String
        url = urlHome & "/interaction_nic/CheckWebData4Trial.asp" & "?Requester=NumberInCircle"
        url = url & "&SerialNumber=" & snumber
        url = url & "&WordTWpsF=" & addinLoc
        url = url & "&Misc=" & misc

        Dim webReq As WebRequest = WebRequest.Create(url)
        webReq.Timeout = 1000

        Try
            Dim webRsp As HttpWebResponse = CType(webReq.GetResponse, HttpWebResponse)
            Dim responseStream As IO.Stream = webRsp.GetResponseStream
            Dim sr As New IO.StreamReader(responseStream)
            Dim returnstring As String = sr.ReadToEnd
            sr.Close()
            responseStream.Close()
            webRsp.Close()

            Select Case returnstring
                Case "0"
                    'ingoreLed authorization
                    UpdateMruXmlFileFnsbW("l")

                    Return False

                Case Else
                    numTries4ChkData = 5

                    Return True
            End Select

        Catch ex As WebException
            numTries4ChkData -= 1
            Thread.Sleep(500)
            If numTries4ChkData > 0 Then
                Return EppWdObj(strs)
            Else
                ShowMsg4ChkData4TrialException()
                Return False
            End If
        End Try

    End Function

    ''' <summary>
    ''' Same purchase-check request, result rule and shared retry counter as ApWdObj. Retries
    ''' recurse into this method. strs needs four elements.
    ''' </summary>
    Private Function EpWdObj(ByVal strs As String()) As Boolean

        Dim snumber As String = strs(0)
        Dim snType As String = strs(1)
        Dim addinLoc As String = strs(2)
        Dim wdObjdefaultTemplate As String = strs(3)

        Dim url As String
        url = urlHome & "/interaction_nic/CheckWebData4Purch.asp" & "?Requester=NumberInCircle"
        url = url & "&SerialNumber=" & snumber
        url = url & "&SnType=" & snType
        url = url & "&WordTWpsF=" & addinLoc
        url = url & "&Misc=" & wdObjdefaultTemplate

        Dim webReq As WebRequest = WebRequest.Create(url)
        webReq.Timeout = 1000

        Try
            Dim webRsp As HttpWebResponse = CType(webReq.GetResponse, HttpWebResponse)
            Dim responseStream As IO.Stream = webRsp.GetResponseStream()
            Dim sr As New IO.StreamReader(responseStream)
            Dim returnString As String = sr.ReadToEnd()
            sr.Close()
            responseStream.Close()
            webRsp.Close()

            Select Case returnString
                Case "0"
                    'ingoreLed authorization
                    UpdateMruXmlFileFnsbW("l")

                    Return False

                Case Else
                    numTries4ChkData = 5

                    Return True
            End Select

        Catch ex As WebException
            numTries4ChkData -= 1
            Thread.Sleep(500)
            If numTries4ChkData > 0 Then
                Return EpWdObj(strs)
            Else
                ShowMsg4ChkData4PurchException()
                Return False
            End If
        End Try

    End Function

    Private Sub tsmiExit1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmiExit1.Click
        Me.Close()
    End Sub

    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        ' Only a left double-click acts, and only while cniForm is Nothing. It reuses the
        ' tsmiCircledNum click handler through PerformClick, so a second form is not opened.
        If e.Button.Equals(MouseButtons.Left) Then
            If IsNothing(cniForm) Then
                tsmiCircledNum.PerformClick()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs each time the tray menu opens, so the ribbon items show the current registry state
    ''' rather than the state at startup.
    ''' </summary>
    Private Sub cmsNotifyIcon_Opened(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmsNotifyIcon.Opened

        '##tsmiAddinWpsRibbon
        With tsmiAddinWpsRibbon
            ' When rc is empty, both ribbon items are hidden and no registry check is made.
            If rc = "" Then
                .Visible = False
            Else
                .Visible = True
                .ToolTipText = My.Resources.TadStrings.tttAddinWpsRibbon
                If CheckRegistry4WpsAddInNIC() Then
                    .Text = My.Resources.TadStrings.tsmiTextRemove4mRibbonWPS
                    .Image = My.Resources.Resources.WordRibbonUnhook
                    ' Tag records which state the item shows: "1" when the registry check found
                    ' the add-in and "0" otherwise.
                    .Tag = "1" 'reg exists
                Else
                    .Text = My.Resources.TadStrings.tsmiTextAdd2RibbonWPS
                    .Image = My.Resources.Resources.WordRibbonHook
                    .Tag = "0"
                End If
            End If
        End With

        '##tsmiAddInWordRibbon
        With tsmiAddInWordRibbon
            If rc = "" Then
                .Visible = False
            Else
                .Visible = True
                .ToolTipText = My.Resources.TadStrings.tttAddInWordRibbon
                If CheckRegistry4WordAddInNIC() Then
                    .Text = My.Resources.TadStrings.tsmiTextRemove4mRibbonWord
                    .Image = My.Resources.Resources.WordRibbonUnhook
                    .Tag = "1" 'reg exists
                Else
                    .Text = My.Resources.TadStrings.tsmiTextAdd2RibbonWord
                    .Image = My.Resources.Resources.WordRibbonHook
                    .Tag = "0"
                End If
            End If
        End With
    End Sub

    Private Sub tsmiAbout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tsmiAbout.Click
        ' aboutForm being set means an About window is already open, so the user is told and no
        ' second one is created.
        If Not IsNothing(aboutForm) Then
            Dim titleWord As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
            TadShowMsg(My.Resources.TadStrings.msgAboutFormAlreadyOpened, CStr(titleWord), MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
            Exit Sub
        End If

        Me.ShowAboutForm()

    End Sub

    ''' <summary>
    ''' Identical in request, result rule and retry behaviour to AppWdObj and EppWdObj. Retries
    ''' recurse into this method, and on the final failure it shows the trial-check message.
    ''' </summary>
    Private Function MppWdObj(ByVal strs As String()) As Boolean

        Dim snumber As String = strs(0)
        Dim addinLoc As String = strs(1)
        Dim misc As String = strs(2)

        Dim url As String
        url = urlHome & "/interaction_nic/CheckWebData4Trial.asp" & "?Requester=NumberInCircle"
        url = url & "&SerialNumber=" & snumber
        url = url & "&WordTWpsF=" & addinLoc
        url = url & "&Misc=" & misc

        Dim webReq As WebRequest = WebRequest.Create(url)
        webReq.Timeout = 1000

        Try
            Dim webRsp As HttpWebResponse = CType(webReq.GetResponse, HttpWebResponse)
            Dim responseStream As IO.Stream = webRsp.GetResponseStream
            Dim sr As New IO.StreamReader(responseStream)
            Dim returnstring As String = sr.ReadToEnd
            sr.Close()
            responseStream.Close()
            webRsp.Close()

            Select Case returnstring
                Case "0"
                    'ingoreLed authorization
                    UpdateMruXmlFileFnsbW("l")

                    Return False

                Case Else
                    numTries4ChkData = 5

                    Return True
            End Select

        Catch ex As WebException
            numTries4ChkData -= 1
            Thread.Sleep(500)
            If numTries4ChkData > 0 Then
                Return MppWdObj(strs)
            Else
                ShowMsg4ChkData4TrialException()
                Return False
            End If
        End Try

    End Function

End Class
