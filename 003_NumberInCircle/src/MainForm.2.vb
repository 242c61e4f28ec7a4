Option Explicit On

Imports System.Threading
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports Word = Microsoft.Office.Interop.Word

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region "Member variables of class MainForm"

    ''' <summary>
    ''' Shared, so it can be set before any instance exists; the add-in constructor reads it to pick
    ''' an en-US or zh-CN UI culture before InitializeComponent loads localized resources.
    ''' </summary>
    Public Shared enVersion As Boolean = False

    Dim CurrentDesktopPath As String                '*** Version: 2.0
    Dim CircledNumber As Boolean
    Dim CircledNumSep As Boolean
    Public Property FormColor() As Integer
        Get
            Return _FormColor
        End Get
        Set(value As Integer)
            _FormColor = value
        End Set
    End Property
    Dim bPicFileNotFound As Boolean
    Friend Property Registered() As Boolean
        Get
            Return _Registered
        End Get
        Set(value As Boolean)
            _Registered = value
        End Set
    End Property
    Friend Property TryIt() As Boolean
        Get
            Return _TryIt
        End Get
        Set(value As Boolean)
            _TryIt = value
        End Set
    End Property
    Friend Property RegWhileTryIt() As Boolean
        Get
            Return _RegWhileTryIt
        End Get
        Set(value As Boolean)
            _RegWhileTryIt = value
        End Set
    End Property
    Public Property FnIndent() As Boolean
        Get
            Return _FnIndent
        End Get
        Set(value As Boolean)
            _FnIndent = value
        End Set
    End Property
    Public Property FnSepIndent() As Boolean
        Get
            Return _FnSepIndent
        End Get
        Set(value As Boolean)
            _FnSepIndent = value
        End Set
    End Property
    Public Property NumberStyle() As String
        Get
            Return _NumberStyle
        End Get
        Set(value As String)
            _NumberStyle = value
        End Set
    End Property
    Public Property NumberRule() As Integer
        Get
            Return _NumberRule
        End Get
        Set(value As Integer)
            _NumberRule = value
        End Set
    End Property
    Public Property FnSBV() As Decimal
        Get
            Return _FnSBV
        End Get
        Set(value As Decimal)
            _FnSBV = value
        End Set
    End Property
    Public Property FnSBU() As Integer
        Get
            Return _FnSBU
        End Get
        Set(value As Integer)
            _FnSBU = value
        End Set
    End Property
    '*** Version:1.0.2.x ***
    Public Property QuickScrollDoc() As Boolean
        Get
            Return _QuickScrollDoc
        End Get
        Set(value As Boolean)
            _QuickScrollDoc = value
        End Set
    End Property
    '*********************
    Public Property CircleNum() As ModTypeDef.CircleNum
        Get
            Return _CircleNum
        End Get
        Set(value As ModTypeDef.CircleNum)
            _CircleNum = value
        End Set
    End Property
    Public Property ArrFontNames() As Word.FontNames
        Get
            Return _ArrFontNames
        End Get
        Set(value As Word.FontNames)
            _ArrFontNames = value
        End Set
    End Property
    Public Property CurTemplateSetupID() As Integer
        Get
            Return _CurTemplateSetupID
        End Get
        Set(value As Integer)
            _CurTemplateSetupID = value
        End Set
    End Property
    Public Property ThesisTemplateSetups() As List(Of ModTypeDef.TemplateSetup)
        Get
            Return _ThesisTemplateSetups
        End Get
        Set(value As List(Of ModTypeDef.TemplateSetup))
            _ThesisTemplateSetups = value
        End Set
    End Property

    Friend Property WordLanguage() As Word.WdLanguageID
        Get
            Return _WordLanguage
        End Get
        Set(value As Word.WdLanguageID)
            _WordLanguage = value
        End Set
    End Property
    Friend Property WordVersion() As String
        Get
            Return _WordVersion
        End Get
        Set(value As String)
            _WordVersion = value
        End Set
    End Property

    ''' <summary>
    ''' These public fields hold their initial values until other code changes them; only the trial
    ''' check below writes to any of them in this part of the class.
    ''' </summary>
    Public affiVersion As Boolean = False          '*** Version:1.0.3
    Public affiName As TAD.AffiNameCh = TAD.AffiNameCh.GJ  '*** Version: 1.5.1
    Public affiID As Integer = 200057808                  ' 缺省团队ID
    Public onLine As Boolean = True                ' 缺省状态在线，是否有必要检测AppID可自动判开

    ' 记录是否成功校验过交易数据，虽然这一异常发生很小，也有发生的可能 -- 20230211
    Public checkData4PurchFailed As Boolean = False
    ''' <summary>
    ''' Set to True by CheckData4Trial2 whenever the server answers with anything other than "4";
    ''' nothing here resets it, and a network exception leaves it unchanged.
    ''' </summary>
    Public checkData4TrialFailed As Boolean = False

    Public ArrServerSafe() As Double               ' *** Version:1.0.3

    Public created4mRibbon As Boolean = False           '*** Version: 1.0.2.x -- 用于判断m_Ribbon是否已实例化
    Public created4mWordRibbon As Boolean = False
    Public created4mWpsRibbon As Boolean = False
    Public ribbonUseAllowed As Boolean = True      '*** Version: 1.5.9.x -- 解决启动时图标变暗问题

    Public registeringWhileTry As Boolean = False  ' *** 1.4.5 ***
    Public intoBetaTest As Boolean                 ' *** 1.5.1 ***

    Dim mruDir As String = ""
    Dim curDir As String = ""

    Public urlHome As String = "https://www.quatevia.com"       ' *** 1.5.8.1 ***

    ' 记录鼠标点击时鼠标在设置menu上偏移量（鼠标在控件左上角为原点）
    Dim mouseOffset As Point = New Point()
    ' 记录form原始位置和变动后位置
    Dim originalLoc As New Point()
    Dim currentLoc As New Point()

    Public updateAfterClose As Boolean = False  ' 升级前关闭Word

    ''' <summary>
    ''' Stays -1 until CheckData4Trial2 receives a reply of the form "code+number", when it takes
    ''' the integer after the "+".
    ''' </summary>
    Dim prizeInstant As Integer = -1

    ' 致命的会导致程序崩溃的错误，如网络中断、帐号失效等，5次重试
    Dim numTries4ChkData As Integer = 5
    ''' <summary>
    ''' Retry budgets start at 5. Each failed web call decrements numTries4ChkData, sleeps 500 ms
    ''' and calls itself again, so one check makes at most five attempts before showing an error;
    ''' the counter is shared by all the checks below.
    ''' </summary>
    Dim numTries4DecrOnlineCnt As Integer = 5
    Dim numTried4UpdaHrsUsed As Integer = 5

    Dim dicFontSize As New Dictionary(Of String, Single)
    Dim dicModifier As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Keyed by a 16-bit key code value and mapped to its display string; the two dictionaries
    ''' above map names to a font size and a modifier value.
    ''' </summary>
    Dim dicKeyCode As New Dictionary(Of UInt16, String)

    ''' <summary>
    ''' Two-element arrays: index 0 holds the caption parameters placed before the figure or table
    ''' and index 1 those placed behind it.
    ''' </summary>
    Dim _capParsForFig(1) As ModTypeDef.CaptionParamsForFigAndTab   ' 0: Before; 1: Behind
    Dim _capParsForTab(1) As ModTypeDef.CaptionParamsForFigAndTab

#End Region

#Region ""

#End Region

    '*** Version:1.0.2.x ***-*** Begin ***-========================================
    ' 卷滚文档
    ' 全局鼠标钩子，检测鼠标滚轮事件
    Private mouseHookId As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' The delegate is kept in a field so the garbage collector cannot reclaim it while the native
    ''' hook still holds a pointer to it; a collected delegate would crash on the next mouse event.
    ''' </summary>
    Private mouseHookProcDelegate As LowLevelMouseHookProc = New LowLevelMouseHookProc(AddressOf MouseProc)
    ''' <summary>
    ''' Low-level mouse hook callback. It only watches wheel messages and always passes every
    ''' message on through CallNextHookEx, so the normal wheel scroll still reaches the window; the
    ''' quick scroll is triggered on top of it.
    ''' </summary>
    Private Function MouseProc(nCode As Integer, wParam As Integer, ByRef lParam As MSLLHOOKSTRUCT) As Integer
        ' Notice the explict ByRef in the above function declaration. This parameter is passed by Reference
        If nCode <> HC_ACTION Then
            ' The hook contract requires passing negative or non-action codes straight on without
            ' processing them.
            Return CallNextHookEx(mouseHookId, nCode, wParam, lParam)
        End If
        '
        Select Case wParam
            Case WM_MOUSEWHEEL, WM_MOUSEHWHEEL   ' 鼠标滚动  522, 526
                ' Quick scrolling is opt-in through the QuickScrollDoc property; with it off,
                ' wheel messages pass through untouched.
                If QuickScrollDoc Then  ' MainForm.QuickScrollDoc, 卷滚文档快速翻页
                    If wpsVersion Then
                        ' The two-key combination is tested before Shift alone because Shift+Alt
                        ' would also satisfy the Shift-only test. In WPS, Shift+Alt scrolls by
                        ' page and Shift alone scrolls by large steps.
                        If (Control.ModifierKeys And (Keys.Shift Or Keys.Alt)) = (Keys.Shift Or Keys.Alt) Then
                            TadScroll(lParam, False)
                        ElseIf (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                            TadScroll(lParam, True)
                        End If
                    Else
                        ' MainForm.wpsVersion
                        If (Control.ModifierKeys And (Keys.Shift Or Keys.Control)) = (Keys.Shift Or Keys.Control) Then
                            TadScroll(lParam, False)
                        ElseIf (Control.ModifierKeys And (Keys.Shift Or Keys.Alt)) = (Keys.Shift Or Keys.Alt) Then
                            TadScroll(lParam, False)
                        ElseIf (Control.ModifierKeys And Keys.Shift) = Keys.Shift Then
                            TadScroll(lParam, True)
                        End If
                    End If
                End If
        End Select
        Return CallNextHookEx(mouseHookId, nCode, wParam, lParam)
    End Function
    Private Sub TadScroll(ByRef lParam As MSLLHOOKSTRUCT, ByVal largeScroll As Boolean)
        ' The wheel delta sits in the high 16 bits of mouseData; the arithmetic shift keeps its
        ' sign, so one notch toward the user gives -120 and one away gives 120.
        Dim mouseData As Integer = lParam.mouseData >> 16
        If largeScroll Then
            ' The delta is carried in a MouseEventArgs so the handlers below only need its sign;
            ' the button and point values are not used there.
            RaiseEvent TadScrollDocByLarge(Me, New MouseEventArgs(MouseButtons.Middle, 0, lParam.pt.x, lParam.pt.y, mouseData))
        Else
            RaiseEvent TadScrollDocByPage(Me, New MouseEventArgs(MouseButtons.Middle, 0, lParam.pt.x, lParam.pt.y, mouseData))
        End If
    End Sub
    Private Sub MainForm_TadScrollDocByLarge(sender As Object, e As MouseEventArgs) Handles Me.TadScrollDocByLarge
        ' Each wheel notch only adds +1 or -1 to the shared counter; the actual scroll is deferred
        ' to the timer so a burst of notches becomes one call. For example, three quick notches
        ' away from the user leave the counter at 3.
        mmbCounter4Scroll += IIf(e.Delta > 0, 1, -1)
        ' Starting an already running timer is skipped so the debounce interval is not restarted
        ' on every notch.
        If Not timerTadScrollDocByLarge.Enabled Then timerTadScrollDocByLarge.Start()
    End Sub
    Private Sub MainForm_TadScrollDocByPage(sender As Object, e As MouseEventArgs) Handles Me.TadScrollDocByPage
        mmbCounter4Scroll += IIf(e.Delta > 0, 1, -1)
        If Not timerTadScrollDocByPage.Enabled Then timerTadScrollDocByPage.Start()
    End Sub
    ''' <summary>
    ''' Scrolls the active window by the net notch count gathered by the timers, passed as the Up
    ''' argument; Missing.Value leaves the other directions at their COM defaults.
    ''' </summary>
    Private Sub ScrollDoc(ByVal mmbCounter As Integer, ByVal byLarge As Boolean)
        Dim wdWnd As Word.Window = wdObj.ActiveWindow
        If byLarge Then
            Try
                wdWnd.LargeScroll(Down:=Missing.Value, Up:=mmbCounter, ToRight:=Missing.Value, ToLeft:=Missing.Value)
            Catch ex As Exception
            End Try
        Else
            Try
                wdWnd.PageScroll(Down:=Missing.Value, Up:=mmbCounter)
            Catch ex As Exception
            End Try
        End If
        ' Dropping the reference to the COM window object lets it be released.
        wdWnd = Nothing
    End Sub
    ''' <summary>
    ''' Debounce: each tick compares the counter with its value at the previous tick. While notches
    ''' keep arriving the values differ and the timer keeps running; once a whole interval passes
    ''' with no change, the timer stops, scrolls by the total and resets both counters to 0.
    ''' Example: counter 3, previous 0 means still counting; the next tick sees 3 and 3 and scrolls
    ''' by 3.
    ''' </summary>
    Private Sub timerTadScrollDocByLarge_Tick(sender As Object, e As EventArgs) Handles timerTadScrollDocByLarge.Tick
        mmbCounting4Scroll = CBool(IIf(mmbCounter4Scroll <> mmbCounterPre4Scroll, True, False))
        mmbCounterPre4Scroll = mmbCounter4Scroll
        If Not mmbCounting4Scroll Then
            timerTadScrollDocByLarge.Stop()
            ScrollDoc(mmbCounter4Scroll, True)
            mmbCounter4Scroll = 0
            mmbCounterPre4Scroll = 0
        End If
    End Sub
    ''' <summary>
    ''' Same debounce as the large-scroll timer, but it ends in a page scroll. Both timers share the
    ''' same counters.
    ''' </summary>
    Private Sub timerTadScrollDocByPage_Tick(sender As Object, e As EventArgs) Handles timerTadScrollDocByPage.Tick
        mmbCounting4Scroll = CBool(IIf(mmbCounter4Scroll <> mmbCounterPre4Scroll, True, False))
        mmbCounterPre4Scroll = mmbCounter4Scroll
        If Not mmbCounting4Scroll Then
            timerTadScrollDocByPage.Stop()
            ScrollDoc(mmbCounter4Scroll, False)
            mmbCounter4Scroll = 0
            mmbCounterPre4Scroll = 0
        End If
    End Sub
    ' 在Win7下，若两个I/O进程均未激活，Win7中，需要两步才能将非必要进程激活到最上面，
    ' 在提供的SetForegroundWindow方法中需要作额外处理
    Friend Sub SetForegroundWindowInternal(ByVal hWnd As IntPtr)
        Dim lockTimeOutNow As Long = 0
        Const lockTimeOutZero As Int32 = 0
        Dim hCurrWnd As IntPtr = Nothing
        Dim dwMyID As System.Int32 = 0
        Dim dwCurrID As System.Int32 = 0
        hCurrWnd = MainForm.GetForegroundWindow
        dwMyID = MainForm.GetCurrentThreadId
        ' The second argument 0 means the owning process id is not requested; only the thread id
        ' is compared.
        dwCurrID = MainForm.GetWindowThreadProcessId(CInt(hCurrWnd), 0)
        If dwMyID <> dwCurrID Then
            MainForm.AttachThreadInput(dwMyID, dwCurrID, True)
            ' The current timeout is read into lockTimeOutNow first, so the same value can be
            ' written back after the window switch.
            MainForm.SystemParametersInfo(SPI_GETFOREGROUNDLOCKTIMEOUT, 0, lockTimeOutNow, 0)
            MainForm.SystemParametersInfo(SPI_SETFOREGROUNDLOCKTIMEOUT, 0, lockTimeOutZero, 0)
            MainForm.AllowSetForegroundWindow(dwMyID)
        End If
        MainForm.SetForegroundWindow(hWnd)
        If dwMyID <> dwCurrID Then
            MainForm.SystemParametersInfo(SPI_SETFOREGROUNDLOCKTIMEOUT, 0, lockTimeOutNow, 0)
            MainForm.AttachThreadInput(dwMyID, dwCurrID, False)
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when the foreground window's class name is one of the desktop, Explorer or
    ''' WorkerW classes listed, so callers act only when one of those shell windows is in front; an
    ''' empty class name or any other window gives False.
    ''' </summary>
    Private Function IsWdObjWndNeedToBeSetForeground() As Boolean
        Dim intPtr_hWnd As IntPtr = New IntPtr()
        Dim sb As New StringBuilder(256)
        intPtr_hWnd = MainForm.GetForegroundWindow
        If MainForm.GetClassName(intPtr_hWnd, sb, 256) > 0 Then
            Select Case sb.ToString
                Case "Progman"
                    ' Windows 桌面
                    Return True
                Case "CabinetWClass"
                    ' Windows 资源管理窗口
                    Return True
                Case "WorkerW"
                    ' Windows 文件另存对话框
                    Return True
                Case Else
                    Return False
            End Select
        End If
        Return False
    End Function
    '*** Version:1.0.2.x ***-*** End ***-==========================================

    Public Sub New()
        ' The culture is set before InitializeComponent because localized form resources are
        ' loaded there.
        SetCulture()
        InitializeComponent()
        TAD.mf = Me
    End Sub

    ''' <summary>
    ''' Constructor used when the form is created with a host application object and ribbon. The UI
    ''' culture is fixed from the shared enVersion flag, the host objects are stored, and only then
    ''' are InitVars, InitProps and InitCtrls4Addin run, after all five arguments have been stored.
    ''' </summary>
    Public Sub New(ByVal curDir As String, ByVal mruDir As String, ByVal wpsVersion As Boolean, ByVal wdObj As Object, ByVal ribbon As Object)
        If enVersion Then
            Thread.CurrentThread.CurrentUICulture = New CultureInfo("en-US")
        Else
            Thread.CurrentThread.CurrentUICulture = New CultureInfo("zh-CN")
        End If
        InitializeComponent()
        TAD.mf = Me
        Me.curDir = curDir
        Me.mruDir = mruDir
        Me.wpsVersion = wpsVersion
        ' The host object is held as a Word.Application whether or not wpsVersion is set.
        Me.wdObj = CType(wdObj, Word.Application)
        Me.ribbon = ribbon
        ' Marks which ribbon kind was supplied: the general flag is always set, plus exactly one
        ' of the Word or WPS flags.
        created4mRibbon = True
        If wpsVersion Then
            created4mWpsRibbon = True
        Else
            created4mWordRibbon = True
        End If
        InitVars()
        InitProps()
        InitCtrls4Addin()
    End Sub

    ''' <summary>
    ''' Load path for the standalone form: it stays hidden and out of the taskbar, creates the app
    ''' mutex, sets the tray icon and hides some of its menu items before initializing.
    ''' </summary>
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Visible = False
        CreateAppMutex()
        NotifyIcon1.Icon = My.Resources.CircledNumber_322
        HideTsmisCmsNotifyIcon()
        InitVars()
        InitProps()
        ShowInTaskbar = False
        ' Visibility is set to False again after initialization, after ShowInTaskbar has been
        ' changed.
        Me.Visible = False
        InitCtrls()
    End Sub

    ''' <summary>
    ''' Records whether the file at photoPath exists; callers read bPicFileNotFound instead of
    ''' checking the disk again.
    ''' </summary>
    Private Sub CheckPhotoPath()
        If File.Exists(photoPath) Then
            bPicFileNotFound = False
        Else
            bPicFileNotFound = True
        End If
    End Sub

    ''' <summary>
    ''' Sends the three strings as query values to the trial-check page. A reply of exactly "0"
    ''' triggers UpdateMruXmlFileFnsbW("l") and returns False; any other reply returns True and
    ''' restores the retry budget to 5. Only WebException is retried: after the shared counter runs
    ''' out, a message is shown and False is returned, and other exceptions reach the caller.
    ''' </summary>
    Private Function CppWdObj(ByVal strs() As String) As Boolean
        ' strs must have at least three elements, or indexing throws before any request is made.
        Dim serialNum As String = strs(0)
        Dim wordTwpsF As String = strs(1)
        Dim misc As String = strs(2)
        Dim url As String = urlHome & "/interaction_nic/CheckWebData4Trial.asp?Requester=NumberInCircle"
        url = url & "&SerialNumber=" & serialNum
        url = url & "&WordTWpsF=" & wordTwpsF
        url = url & "&Misc=" & misc
        Dim request As WebRequest = WebRequest.Create(url)
        Dim respStream As Stream
        Dim respReader As StreamReader
        Dim response As HttpWebResponse
        Dim respText As String
        Try
            ' The 1000 ms timeout covers getting the response, so a slow server counts as a failed
            ' attempt and uses up one retry.
            request.Timeout = 1000
            response = CType(request.GetResponse(), HttpWebResponse)
            respStream = response.GetResponseStream()
            respReader = New StreamReader(respStream)
            respText = respReader.ReadToEnd()
            respReader.Close()
            respStream.Close()
            response.Close()
            Select Case respText
                Case "0"
                    UpdateMruXmlFileFnsbW("l")
                    Return False
            End Select
            numTries4ChkData = 5
            Return True
        Catch ex As WebException
            numTries4ChkData -= 1
            Thread.Sleep(500)
            If numTries4ChkData > 0 Then
                ' The recursive call's result is returned directly, so the first attempt that gets
                ' a reply decides the outcome.
                Return CppWdObj(strs)
            End If
            ShowMsg4ChkData4TrialException()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same protocol as CppWdObj against the purchase-check page, with an extra SnType value, so
    ''' strs needs four elements. A reply of "0" returns False after updating the MRU file; any
    ''' other reply returns True.
    ''' </summary>
    Private Function CpWdObj(ByVal strs() As String) As Boolean
        Dim serialNum As String = strs(0)
        Dim snType As String = strs(1)
        Dim wordTwpsF As String = strs(2)
        Dim misc As String = strs(3)
        Dim url As String = urlHome & "/interaction_nic/CheckWebData4Purch2.asp?Requester=NumberInCircle"
        url = url & "&SerialNumber=" & serialNum
        url = url & "&SnType=" & snType
        url = url & "&WordTWpsF=" & wordTwpsF
        url = url & "&Misc=" & misc
        Dim request As WebRequest = WebRequest.Create(url)
        Dim respStream As Stream
        Dim respReader As StreamReader
        Dim response As HttpWebResponse
        Dim respText As String
        Try
            request.Timeout = 1000
            response = CType(request.GetResponse(), HttpWebResponse)
            respStream = response.GetResponseStream()
            respReader = New StreamReader(respStream)
            respText = respReader.ReadToEnd()
            respReader.Close()
            respStream.Close()
            response.Close()
            Select Case respText
                Case "0"
                    UpdateMruXmlFileFnsbW("l")
                    Return False
            End Select
            numTries4ChkData = 5
            Return True
        Catch ex As WebException
            numTries4ChkData -= 1
            Thread.Sleep(500)
            If numTries4ChkData > 0 Then
                Return CpWdObj(strs)
            End If
            ShowMsg4ChkData4PurchException()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' pp is the allowed period in days and 0 means unlimited, so it returns False without parsing
    ''' rt. Otherwise rt is parsed with the invariant culture, and a text that cannot be parsed
    ''' throws to the caller. Example: pp = 30 gives True with a message once DateDiff counts 31
    ''' days since rt, and False at 30.
    ''' </summary>
    Friend Function CheckPurchPeriodExpired(ByVal rt As String, ByVal pp As Integer) As Boolean
        If pp = 0 Then
            Return False
        End If
        Dim nowTime As DateTime = DateTime.Now
        Dim startTime As DateTime = DateTime.Parse(rt, CultureInfo.InvariantCulture)
        If DateDiff("d", startTime, nowTime) > pp Then
            ShowMsg4ChkData4PurchFailEndTime()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Fixed 10-day trial counted from the xmlCt value parsed with the invariant culture; more than
    ''' 10 days by DateDiff shows the expiry message and returns True.
    ''' </summary>
    Friend Function CheckTrialPeriodExpired() As Boolean
        Dim nowTime As DateTime = DateTime.Now
        Dim startTime As DateTime = DateTime.Parse(xmlCt, CultureInfo.InvariantCulture)
        If DateDiff("d", startTime, nowTime) > 10 Then
            ShowMsg4ChkData4TrialFailEndTime()
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Asks the server for the charged amount and converts the reply with CDec. A non-numeric reply
    ''' throws inside the Try and is retried like a network error. Once retries run out, it shows a
    ''' message, resets the counter and returns 0, so 0 can mean either a real zero or a failed
    ''' check.
    ''' </summary>
    Friend Function CheckCharged4Purch(ByVal serialNum As String) As Decimal
        Dim url As String = urlHome & "/interaction_nic/CheckCharged4Purch.asp?Requester=NumberInCircle"
        url = url & "&SerialNumber=" & serialNum
        Dim request As WebRequest = WebRequest.Create(url)
        Try
            request.Timeout = 1000
            ' Setting Proxy to Nothing sends the request directly and skips proxy detection.
            request.Proxy = Nothing
            Dim respStream As Stream
            Dim respReader As StreamReader
            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
            respStream = response.GetResponseStream()
            ' The body read gets a separate 10-second timeout on top of the 1-second request
            ' timeout.
            respStream.ReadTimeout = 10000
            respReader = New StreamReader(respStream)
            Dim respText As String = respReader.ReadToEnd()
            respReader.Close()
            respStream.Close()
            response.Close()
            Return CDec(respText)
        Catch ex As Exception
            numTries4ChkData -= 1
            Thread.Sleep(500)
            If numTries4ChkData > 0 Then
                Return CheckCharged4Purch(serialNum)
            End If
            ShowMsg4ChkChargedException()
        End Try
        numTries4ChkData = 5
        Return 0D
    End Function

    ''' <summary>
    ''' Trial counterpart of CheckCharged4Purch with the same retry, conversion and 0-on-failure
    ''' behavior.
    ''' </summary>
    Friend Function CheckCharged4Trial(ByVal serialNum As String) As Decimal
        Dim url As String = urlHome & "/interaction_nic/CheckCharged4Trial.asp?Requester=NumberInCircle"
        url = url & "&SerialNumber=" & serialNum
        Dim request As WebRequest = WebRequest.Create(url)
        Try
            request.Timeout = 1000
            request.Proxy = Nothing
            Dim respStream As Stream
            Dim respReader As StreamReader
            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
            respStream = response.GetResponseStream()
            respStream.ReadTimeout = 10000
            respReader = New StreamReader(respStream)
            Dim respText As String = respReader.ReadToEnd()
            respReader.Close()
            respStream.Close()
            response.Close()
            Return CDec(respText)
        Catch ex As Exception
            numTries4ChkData -= 1
            Thread.Sleep(500)
            If numTries4ChkData > 0 Then
                Return CheckCharged4Trial(serialNum)
            End If
            ShowMsg4ChkChargedException()
        End Try
        numTries4ChkData = 5
        Return 0D
    End Function

    ''' <summary>
    ''' Trial check that also asks for prize data. It makes a single attempt: exceptions are
    ''' swallowed and return False without a message or retry, and without touching
    ''' checkData4TrialFailed.
    ''' </summary>
    Friend Function CheckData4Trial2(ByVal serialNum As String, ByVal wordTwpsF As String, ByVal misc As String) As Boolean
        Dim arrResult() As String
        Dim url As String = urlHome & "/interaction_nic/CheckWebData4Trial.asp?Requester=NumberInCircle"
        url = url & "&SerialNumber=" & serialNum
        url = url & "&WordTWpsF=" & wordTwpsF
        url = url & "&Misc=" & misc
        url &= "&CheckPrize=true"
        Dim request As WebRequest = WebRequest.Create(url)
        Dim respStream As Stream
        Dim respReader As StreamReader
        Dim response As HttpWebResponse
        Dim respText As String
        Try
            request.Timeout = 1000
            request.Proxy = Nothing
            response = CType(request.GetResponse(), HttpWebResponse)
            respStream = response.GetResponseStream()
            respStream.ReadTimeout = 10000
            respReader = New StreamReader(respStream)
            respText = respReader.ReadToEnd()
            respReader.Close()
            respStream.Close()
            response.Close()
            ' A reply such as "4+2" is split at "+": "4" is used as the status code and 2 is
            ' stored in prizeInstant. A non-numeric part after "+" throws and ends in the
            ' swallowed catch, returning False.
            If respText.IndexOf("+") <> -1 Then
                arrResult = respText.Split(New Char() {"+"c})
                respText = arrResult(0)
                prizeInstant = CInt(arrResult(1))
            End If
            ' Only "4" passes. Codes 0, 1 and 3 and any unknown reply set the failure flag and
            ' show the matching message: bad serial, online count, or end time, with unknown
            ' replies treated as a bad serial.
            Select Case respText
                Case "0"
                    checkData4TrialFailed = True
                    ShowMsg4ChkData4TrialFailSN()
                Case "1"
                    checkData4TrialFailed = True
                    ShowMsg4ChkData4TrialFailOnlineCnt()
                Case "3"
                    checkData4TrialFailed = True
                    ShowMsg4ChkData4TrialFailEndTime()
                Case "4"
                    Return True
                Case Else
                    checkData4TrialFailed = True
                    ShowMsg4ChkData4TrialFailSN()
            End Select
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Retrying trial check. "4" resets the budget and returns True. Codes 0, 1 and 3, or any other
    ''' reply, show a message and fall through to return False, which also resets the budget.
    ''' Exceptions, including timeouts, are retried until the shared counter runs out.
    ''' </summary>
    Friend Function CheckData4Trial(ByVal serialNum As String, ByVal wordTwpsF As String, ByVal misc As String) As Boolean
        Dim url As String = urlHome & "/interaction_nic/CheckWebData4Trial.asp?Requester=NumberInCircle"
        url = url & "&SerialNumber=" & serialNum
        url = url & "&WordTWpsF=" & wordTwpsF
        url = url & "&Misc=" & misc
        Dim request As WebRequest = WebRequest.Create(url)
        Dim respStream As Stream
        Dim respReader As StreamReader
        Dim response As HttpWebResponse
        Dim respText As String
        Try
            request.Timeout = 1000
            request.Proxy = Nothing
            response = CType(request.GetResponse(), HttpWebResponse)
            respStream = response.GetResponseStream()
            respStream.ReadTimeout = 10000
            respReader = New StreamReader(respStream)
            respText = respReader.ReadToEnd()
            respReader.Close()
            respStream.Close()
            response.Close()
            Select Case respText
                Case "0"
                    ShowMsg4ChkData4TrialFailSN()
                Case "1"
                    ShowMsg4ChkData4TrialFailOnlineCnt()
                Case "3"
                    ShowMsg4ChkData4TrialFailEndTime()
                Case "4"
                    numTries4ChkData = 5
                    Return True
                Case Else
                    ShowMsg4ChkData4TrialFailSN()
            End Select
        Catch ex As Exception
            numTries4ChkData -= 1
            Thread.Sleep(500)
            If numTries4ChkData > 0 Then
                Return CheckData4Trial(serialNum, wordTwpsF, misc)
            End If
            ' Reached only on the attempt that exhausts the budget; earlier failing attempts
            ' return through the recursive call above.
            ShowMsg4ChkData4TrialException()
        End Try
        numTries4ChkData = 5
        Return False
    End Function
End Class
