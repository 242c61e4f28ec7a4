Imports System.Text
Imports System.IO
Imports System.Media
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Threading
Imports System.Resources
Imports System.ComponentModel
Imports System.Management
Imports System.Runtime.InteropServices


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents tsmiIntroPWS As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsmiIntroTMK As System.Windows.Forms.ToolStripMenuItem

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Form dispose its window handle even if disposing a
        ' component throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

#Region "Constructor, API Declarations and Variables"

#Region "variables related to Word"

    ''' <summary>
    ''' WithEvents makes Handles clauses for Word application events attach to whatever object is
    ''' assigned here; assigning Nothing or a new instance detaches the old one.
    ''' </summary>
    Friend WithEvents wdObj As Microsoft.Office.Interop.Word.Application
    ' store current system parameters
    Const SPI_SETFOREGROUNDLOCKTIMEOUT As Integer = &H2001
    Const SPI_GETFOREGROUNDLOCKTIMEOUT As Integer = &H2000
    Const SPIF_UPDATEINIFILE As Integer = &H1 'makes the change permanent (Recommened but not essential)
    Const SPIF_SENDWININICHANGE As Integer = &H2
    ''' <summary>
    ''' Passing -1 to AllowSetForegroundWindow lets any process take the foreground, not just one
    ''' process id.
    ''' </summary>
    Const ASFW_ANY As Integer = -1
    ''' <summary>
    ''' GetWindowLong with this index returns the style bits; a nonzero result of And WS_MINIMIZE
    ''' means the window is minimized.
    ''' </summary>
    Private Const GWL_STYLE As Integer = (-16)
    Private Const WS_MINIMIZE As Integer = &H20000000
    Dim fgHwndB4PopUp As IntPtr

    Dim sbTAD As Microsoft.Office.Tools.Ribbon.RibbonSplitButton   '"sbTAD"
    Dim sbRecInsRef As Microsoft.Office.Tools.Ribbon.RibbonSplitButton   '"sbRecInsRef"
    Dim sbToggleRecordLoc As Microsoft.Office.Tools.Ribbon.RibbonSplitButton   '"sbToggleRecordLoc"
    Dim sbEditRefs As Microsoft.Office.Tools.Ribbon.RibbonSplitButton   '"sbEditRefs"
    Dim rbEditRefsNoNew As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbEditRefsNoNew"
    Dim rbEditRefsRestore As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbEditRefsRestore"
    Dim rbEditRefsEndNote As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbEditRefsEndNote"
    Dim rbLockRange As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbLockRange"
    Dim sbNavSelect As Microsoft.Office.Tools.Ribbon.RibbonSplitButton   '"sbNavSelect"
    Dim sbLockAspect As Microsoft.Office.Tools.Ribbon.RibbonSplitButton   '"sbLockAspect"
    Dim sbShowFigBorder As Microsoft.Office.Tools.Ribbon.RibbonSplitButton   '"sbShowFigBorder"
    Dim rbShareFigCap As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbShareFigCap"
    Dim rbSeparateFigCap As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbSeparateFigCap"
    Dim rbSameHeight As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbSameHeight"
    Dim rbSameWidth As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbSameWidth"
    Dim rbSameSize As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbSameSize"
    Dim rbSameScale As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbSameScale"
    Dim sbTblSwitch1 As Microsoft.Office.Tools.Ribbon.RibbonSplitButton   '"sbTblSwitch1"
    Dim rbConsecToggleMerge As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbConsecToggleMerge"
    Dim rbFieldsShowCode As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbFieldsShowCode"
    Dim rbHeadingSwitch As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbHeadingSwitch"
    Dim rbAppendixHeadSwitch As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbAppendixHeadSwitch"
    Dim rbFieldsHeading As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbFieldsHeading"
    Dim rbFieldsAppendixHead As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbFieldsAppendixHead"
    Dim rbBmShowList As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbBmShowList"
    Dim rbBmAdd As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbBmAdd"
    Dim rbBmInsert As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbBmInsert"
    Dim rbBmInsertBatch As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbBmInsertBatch"
    Dim rbBmInsertBatchOtherRow As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbBmInsertBatchOtherRow"
    Dim rbRegulateLayouts As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbRegulateLayouts"
    Dim rbRegUpdLayouts As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbRegUpdLayouts"
    Dim rbTopLine As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbTopLine"
    Dim rbBottomline As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbBottomline"
    Dim tbRecInsRng As Microsoft.Office.Tools.Ribbon.RibbonToggleButton   '"tbRecInsRng"
    Dim rbCircledNum As Microsoft.Office.Tools.Ribbon.RibbonButton   '"rbCircledNum"

    ''' <summary>
    ''' Typed As Object, so its members are late-bound: a misspelt member name compiles and fails
    ''' only at run time.
    ''' </summary>
    Dim ribbon As Object

#End Region

#Region "variables related to Main/Prefs Forms' Member Control Access"

    ''' <summary>
    ''' These match the Win32 IDOK (1) and IDYES (6) results and the numeric values of
    ''' DialogResult.OK and DialogResult.Yes, so either kind of result can be compared to them.
    ''' </summary>
    Friend Const dlgOK As Integer = 1
    Friend Const dlgYes As Integer = 6

#End Region


    ' ensure only one instance of this program
    Dim appMutex As Mutex
    Dim startedViaAddin As Boolean

    Friend wpsVersion As Boolean

    Dim photoDir As String      'dir path to save photos of Bookmarks
    Friend photoPath As String

    Friend mruObj As Mru        'public mru obj
    Friend rc As String 'string as resourcesCat
    Friend xmlCt As String 'string as xmls_Cat
    Friend resource As System.ComponentModel.ComponentResourceManager

#Region "variables related to MainForm resizing and moving"

    Dim isMouseDown As Boolean
    Dim bDrawerOpen As Boolean
    Public bReturnLoc As Boolean

#End Region

#Region "variables related to EditRefsBtn's menu items, etc."

    ' controls default behavior of bShowFieldCodes, to switch btwn normal mode and found-mode
    Public bEditRefsNoNew As Boolean
    Dim bHeadingLvlNBatSelNum As Boolean

#End Region

    Friend scaleDpi As Single
    Friend scaleDpi2 As Single  'field2 for auxiliary use

#Region "variables related to updater"

    Friend updaterPath As String

#End Region

#Region "variables related to vstorInst"

    Friend vstorInstPath As String
    Friend vstorInstCancelled As Boolean

#End Region

#Region "variables related to Prize"

    Friend bPrizeClosedByUser As Boolean

#End Region

#Region "variables related to Right_Click_InsertCircledNum"

    ' if true, one or more circled numbers are inserted at rngIns and thus tempPointer is out of sync
    Public bCircledNumIns As Boolean
    Dim curRecordName As String
    Dim rngNormal4CrSort As Microsoft.Office.Interop.Word.Range
    ' fnts4crsort is the in-batch only fn in caption paras
    Dim rngFnts4CrSort As Microsoft.Office.Interop.Word.Range
    Dim rngEnts4CrSort As Microsoft.Office.Interop.Word.Range
    Friend rngType4Sorting As Integer
    Friend startNum4Sorting As Integer
    Friend numRule4Sorting As TAD.NumberingRule
    Friend removeCirclesInBatch As Boolean
    Dim addFN94mNormal As Boolean
    Dim delRng4CircledNum As Boolean

#End Region

#Region "variables related to AddIn_Drawer Forms"

    Friend cnsForm As CircledNumSortForm
    Friend cnoForm As CircledNumOptionsForm
    Friend cniForm As CircledNumInsForm
    Private vdForm As VstorDownloadForm
    Dim funcMenuHideForm As Form

#End Region

    Friend prgsForm As ProgressForm
    Friend aboutForm As AboutForm
    Friend regTryForm As RegistrationTrialForm

    ' kept here to prevent 2 copies opened simultaneously
    Dim wdAppProcess As Process
    Private iSbarPrgs As Integer
    Private iSbarPrgsMax As Integer

    ''' <summary>
    ''' In VB.NET the trailing As applies to every name in the list, so both fields are Boolean; the
    ''' same holds for the paired declarations below.
    ''' </summary>
    Friend bmFormShowHidden, bmFormSortByName As Boolean

    ' control whether a msgbox is displayed
    Friend msgShowing As Boolean
    Dim trialExpireDate, trialHoursRemain As String
    Friend capPlaceHolder As String
    Friend wsFormDefaultSrchTxt As String

#Region "Variables related to Timer Controls for monitoring mouse wheel movements and scroll Doc"

    ' below vars are for timerTadScalePic and timerTadPageScroll
    Dim mmbCounter4Scale, mmbCounterPre4Scale As Integer
    Dim mmbCounting4Scale As Boolean

    ' below vars are for timerTadScrollDocByLarge and timerTadScrollDocByPage
    Dim mmbCounter4Scroll, mmbCounterPre4Scroll As Integer
    Dim mmbCounting4Scroll As Boolean

#End Region

    Private _cmsColor As Integer
    Private _buttonTextColor As Integer
    Private _buttonBGColor As Integer
    Private _buttonHighlightColor As Integer
    Friend fontNames As String()    'arrFontNames
    Friend fontSizes As String()    'arrFontSizes

    Private _Registered As Boolean  'whether this word version is activated
    Private _TryIt As Boolean   'whether this word version is being tried
    Private _RegWhileTryIt As Boolean

    Private _FormColor As Integer       'formColor based on button back colors
    Private _FnIndent As Boolean        'fn area- indented from caption, in order to differ better
    Private _FnSepIndent As Boolean
    Private _NumberStyle As String      'fn num style
    Private _NumberRule As Integer     'numbering rule: book-based/chap-based/sect-based/doc-based
    Private _FnSBV As Decimal       'fn spac bef em val
    Private _FnSBU As Integer       'fn spac bef measure unit
    Private _QuickScrollDoc As Boolean  'whether scroll doc img by page instead of by large extent
    Private _CircleNum As ModTypeDef.CircleNum 'default circled num style, etc.

    Private _ArrFontNames As Microsoft.Office.Interop.Word.FontNames
    Private _CurTemplateSetupID As Integer   'Id of _TemplateSetups(), for caching purpose so as not to query all values everytime
    '  as most operations are performed on a certain subarray
    Private _ThesisTemplateSetups As List(Of ModTypeDef.TemplateSetup)
    Private _WordLanguage As Microsoft.Office.Interop.Word.WdLanguageID    ' system language - en-US, zh-CN, etc
    Private _WordVersion As String  'actual word version

    ' P/Invoke or PInvoke, is a mechanism that allows .NET managed code to call into native/unmanaged code.
    Const WM_DRAWCLIPBOARD As Integer = &H308 ' see msdn WM_DRAWCLIPBOARD message
    ''' <summary>
    ''' A window in the clipboard viewer chain must pass WM_DRAWCLIPBOARD on to the next viewer, and
    ''' on WM_CHANGECBCHAIN must either update its stored next handle or forward the message. It
    ''' must also call ChangeClipboardChain before its handle is destroyed, or the chain stays
    ''' broken for every other viewer.
    ''' </summary>
    Const WM_CHANGECBCHAIN As Integer = &H30D

    ''' <summary>
    ''' Returns the handle of the next viewer in the chain, which must be kept for forwarding;
    ''' IntPtr.Zero is a valid result when no other viewer exists.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32", _
     CharSet:=System.Runtime.InteropServices.CharSet.Auto, _
     SetLastError:=True)> _
   Public Shared Function SetClipboardViewer(ByVal HWnd As IntPtr) As IntPtr
    End Function

    Public Declare Auto Function ChangeClipboardChain Lib "user32" _
    (ByVal HWnd As IntPtr, ByVal HWndNext As IntPtr) As Boolean

    Public Declare Auto Function SendMessage Lib "User32" Alias "SendMessage" _
 (ByVal HWnd As IntPtr, ByVal Msg As Int32, _
  ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Int64

    ' below consts are for moving the window to top
    Public Const SW_SHOWMAXIMIZED As Integer = 3
    Public Const WS_EX_TOPMOST As Integer = &H8
    Public Const HWND_TOPMOST As Integer = -1    'the constant value is actually (-1)
    Public Const HWND_NOTOPMOST As Integer = -2  'the constant value is actually (-2)
    ''' <summary>
    ''' Combined as SWP_NOMOVE Or SWP_NOSIZE (&amp;H3), SetWindowPos changes only the Z order and
    ''' ignores x, y, cx and cy.
    ''' </summary>
    Public Const SWP_NOMOVE As Integer = &H2     'retains the current position (ignores X and Y parameters)
    Public Const SWP_NOSIZE As Integer = &H1     'retains the current size (ignores the cx and cy parameters)
    Public Const GWL_EXSTYLE As Integer = -20
    Public Const GW_HWNDPREV As Integer = 3

    <DllImport("User32.dll", EntryPoint:="FindWindow")> _
    Private Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function
    <DllImport("User32.dll", EntryPoint:="ShowWindow")> _
    Private Shared Function ShowWindow(ByVal hwnd As IntPtr, ByVal nCmdShow As Int32) As Boolean
    End Function
    <DllImport("User32.dll", EntryPoint:="GetTopWindow")> _
    Private Shared Function GetTopWindow(ByVal hwnd As IntPtr) As IntPtr
    End Function
    <DllImport("User32.dll", EntryPoint:="GetWindowRect")> _
    Private Shared Function GetWindowRect(ByVal hwnd As IntPtr, _
       ByRef lpRect As RECT) As Boolean
    End Function
    <DllImport("User32.dll", EntryPoint:="GetClientRect")> _
    Private Shared Function GetClientRect(ByVal hwnd As IntPtr, _
         ByRef lpRect As RECT) As Boolean
    End Function
    <DllImport("User32.dll", EntryPoint:="SetWindowPos")> _
    Private Shared Function SetWindowPos(ByVal hwnd As IntPtr, _
            ByVal hWndInsertAfter As Integer, _
            ByVal x As Integer, _
            ByVal y As Int32, _
            ByVal cx As Int32, _
            ByVal cy As Int32, _
            ByVal wFlags As Int32) As Integer
    End Function

    ''' <summary>
    ''' Each successful LoadLibrary raises the module's reference count and needs exactly one
    ''' matching FreeLibrary; a zero return means the load failed.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="LoadLibrary")> _
    Private Shared Function LoadLibrary(ByVal lpFileName As String) As IntPtr
    End Function
    <DllImport("kernel32.dll", EntryPoint:="FreeLibrary")> _
    Friend Shared Function FreeLibrary(ByVal hLibModule As IntPtr) As Int32
    End Function

    ''' <summary>
    ''' Modifiers are OR-ed together; for example, MOD_CONTROL Or MOD_SHIFT gives &amp;H6.
    ''' </summary>
    Public Const MOD_ALT As Integer = &H1
    Public Const MOD_CONTROL As Integer = &H2
    Public Const MOD_SHIFT As Integer = &H4
    ''' <summary>
    ''' A registered hotkey arrives as this message at the registering window, with wParam holding
    ''' the id passed to RegisterHotKey.
    ''' </summary>
    Public Const WM_HOTKEY As Integer = &H312

    'hotkey functions
    <DllImport("User32.dll", EntryPoint:="RegisterHotKey")> _
    Private Shared Function RegisterHotKey(ByVal hwnd As IntPtr, ByVal id As Integer, ByVal fsModifiers As Integer, ByVal vk As Integer) As Integer
    End Function
    ' unregister the Hot Key
    <DllImport("User32.dll", EntryPoint:="UnregisterHotKey")> _
    Private Shared Function UnregisterHotKey(ByVal hwnd As IntPtr, ByVal id As Integer) As Integer
    End Function

    Public Const WM_PAINT As Integer = &HF

#Region "Variables related to Mouse Hooks"

    ' for Mouse Hooks

    ''' <summary>
    ''' The hook procedure may act on a message only when nCode is HC_ACTION. For any other value it
    ''' must pass the call to CallNextHookEx unchanged.
    ''' </summary>
    Const HC_ACTION As Integer = 0
    Const WM_MOUSEWHEEL As Integer = &H20A
    Const WM_MOUSEHWHEEL As Integer = &H20E
    Const WM_MOUSEMOVE As Integer = &H200
    Const WM_LBUTTONDOWN As Integer = &H201
    Const WM_LBUTTONUP As Integer = &H202
    Const WM_MBUTTONDOWN As Integer = &H207
    Const WM_MBUTTONUP As Integer = &H208
    Const WM_RBUTTONDOWN As Integer = &H204
    Const WM_RBUTTONUP As Integer = &H205

    Const WM_XBUTTONDOWN As Integer = &H20B
    Const WM_XBUTTONUP As Integer = &H20C
    ''' <summary>
    ''' For the XBUTTON messages these flags are found in the high word of MSLLHOOKSTRUCT.mouseData.
    ''' </summary>
    Const XBUTTON1 As Integer = &H1
    Const XBUTTON2 As Integer = &H2

    ' below statements are borrowed to handle Mouse Wheel Hook events

    ''' <summary>
    ''' Both events use the MouseEventHandler signature, so handlers read the wheel delta from
    ''' MouseEventArgs.Delta.
    ''' </summary>
    Public Event TadScrollDocByLarge As MouseEventHandler

    Public Event TadScrollDocByPage As MouseEventHandler

    <DllImport("user32.dll", EntryPoint:="SetWindowsHookEx", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)> _
    Private Shared Function SetWindowsHookEx(ByVal idHook As Integer, ByVal lpfn As LowLevelMouseHookProc, ByVal hInstance As IntPtr, ByVal dwThreadId As Integer) As Integer
    End Function
    <DllImport("user32.dll", EntryPoint:="CallNextHookEx", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)> _
    Private Shared Function CallNextHookEx(ByVal hhk As IntPtr, ByVal nCode As Integer, ByVal wParam As Integer, ByRef lParam As MSLLHOOKSTRUCT) As Integer
    End Function
    <DllImport("user32.dll", EntryPoint:="UnhookWindowsHookEx", CharSet:=CharSet.Auto, CallingConvention:=CallingConvention.StdCall)> _
    Private Shared Function UnhookWindowsHookEx(ByVal hhk As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' The "A" alias takes an ANSI module name; passing Nothing returns the handle of the running
    ''' executable.
    ''' </summary>
    Private Declare Function GetModuleHandle Lib "kernel32" Alias "GetModuleHandleA" (ByVal lpModuleName As String) As IntPtr

#End Region

#End Region

#Region "Default Template Pref Vars (MainForm itself)"

    Private Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As IntPtr, ByVal nIndex As Integer) As Integer
    ''' <summary>
    ''' The StringBuilder must be created with a capacity of at least nMaxCount, because the call
    ''' writes up to that many characters into it; the return value is the length copied, and zero
    ''' means failure.
    ''' </summary>
    Private Declare Function GetClassName Lib "user32" Alias "GetClassNameA" (ByVal hwnd As IntPtr, ByVal lpClassName As StringBuilder, ByVal nMaxCount As Integer) As Integer

    Private Declare Function AllowSetForegroundWindow Lib "user32" (ByVal dwProcessId As Integer) As Boolean

    ''' <summary>
    ''' For the GET actions the result is written through the ByRef lpvParam; the return value is
    ''' zero on failure.
    ''' </summary>
    Private Declare Function SystemParametersInfo Lib "user32" Alias "SystemParametersInfoA" ( _
        ByVal uAction As Int32, ByVal uParam As Int32, ByRef lpvParam As Integer, ByVal fuWinIni As Integer) As Integer
    ''' <summary>
    ''' Windows may refuse the foreground change and only flash the taskbar button, so a nonzero
    ''' return does not by itself show the window came to the front.
    ''' </summary>
    Private Declare Function SetForegroundWindow Lib "user32" (ByVal hwnd As IntPtr) As Integer
    Private Declare Function GetForegroundWindow Lib "user32" Alias "GetForegroundWindow" () As IntPtr

#Region "to attach our activating thread into the thread of the proess running the foreground window"
    ''' <summary>
    ''' The thread-attach calls below come in pairs: every AttachThreadInput with fAttach True must
    ''' be undone with False. Otherwise the two threads keep sharing one input queue, with one focus
    ''' and keyboard state.
    ''' </summary>
    Private Declare Function GetCurrentThreadId Lib "kernel32" () As Integer
    Private Declare Function GetWindowThreadProcessId Lib "user32" (ByVal hwnd As Integer, ByRef lpdwProcessId As Integer) As Integer
    Private Declare Function AttachThreadInput Lib "user32" (ByVal idAttach As Integer, ByVal idAttachTo As Integer, ByVal fAttach As Boolean) As Integer
#End Region

    ''' <summary>
    ''' The hdc must be a valid device context that the caller later releases; GetDeviceCaps returns
    ''' zero for an index it does not support.
    ''' </summary>
    <DllImport("gdi32.dll", EntryPoint:="GetDeviceCaps")> _
    Private Shared Function GetDeviceCaps(ByVal hdc As IntPtr, ByVal nIndex As Integer) As Integer
    End Function

#End Region

End Class
