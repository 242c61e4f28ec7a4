' Loads and saves the program's settings file and runs its startup checks. InitVars runs first: it
' fixes the settings-file folder, the helper-program paths and the settings file's creation time,
' then reads the add-in mode, the stored serial and the lookup tables. Stored template setups are
' read from the same XML by GetThesisTemplateSetups and AssignTemplateSetup. UpdateMru and the
' single-value setters write values back through mruObj. RegTryAddin repeats the serial check for
' the add-in path and relies on mruObj and xmlCt being set by InitVars. The helper programs are
' started and then deleted by name from the folder above mruDir.
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq
Imports Microsoft.Win32


Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    'the 2 variables maintained in the Mru file 
    'for updating

    Friend Sub AssignTemplateSetup(ByRef ts As ModTypeDef.TemplateSetup, xElemSetup As XElement, assignCaption As Boolean)
        ' ts is passed ByRef, so the caller's setup is the one that gets filled. Pass False to
        ' keep an existing caption.
        If assignCaption Then
            ts.caption = xElemSetup.Attribute("Caption").Value
        End If
        Dim xElemFootNotes As XElement = xElemSetup.Element("ThesisFootNotes")
        ' Element returns Nothing for a missing child, and reading .Value on Nothing throws, so
        ' every one of these tags must be present or the whole call fails. Decimal values are
        ' parsed with the invariant culture, so a stored "1.5" reads the same on any machine
        ' locale.
        ts.thesisFootNotes = New ModTypeDef.ThesisFootNotes With {
            .fnIndent = CBool(xElemFootNotes.Element("FnIndent").Value),
            .fnSepIndent = CBool(xElemFootNotes.Element("FnSepIndent").Value),
            .numberStyle = xElemFootNotes.Element("NumberStyle").Value,
            .numberRule = CInt(xElemFootNotes.Element("NumberRule").Value),
            .fnSBV = Decimal.Parse(xElemFootNotes.Element("FnSBV").Value, CultureInfo.InvariantCulture),
            .fnSBU = CInt(xElemFootNotes.Element("FnSBU").Value),
            .fontName = xElemFootNotes.Element("FontName").Value,
            .fontSizeNormal = xElemFootNotes.Element("FontSizeNormal").Value,
            .superScriptNormal = CBool(xElemFootNotes.Element("SuperScriptNormal").Value),
            .fontSizeFootnote = xElemFootNotes.Element("FontSizeFootnote").Value,
            .superScriptFootnote = CBool(xElemFootNotes.Element("SuperScriptFootnote").Value),
            .numberColor = CInt(xElemFootNotes.Element("NumberColor").Value),
            .numberDisplay = Decimal.Parse(xElemFootNotes.Element("NumberDisplay").Value, CultureInfo.InvariantCulture),
            .moveRight = Decimal.Parse(xElemFootNotes.Element("MoveRight").Value, CultureInfo.InvariantCulture),
            .moveDown = Decimal.Parse(xElemFootNotes.Element("MoveDown").Value, CultureInfo.InvariantCulture),
            .inverse = CBool(xElemFootNotes.Element("Inverse").Value),
            .largeCircle = CBool(xElemFootNotes.Element("LargeCircle").Value),
            .longCircle = CBool(xElemFootNotes.Element("LongCircle").Value)
        }
        With ts.thesisFootNotes
            ' These tags are optional. Reading stops at the first missing or unparsable one and
            ' the exception is swallowed. Fields read before it keep their values and the rest
            ' keep their defaults, so the order of these lines decides what survives a partial
            ' entry.
            Try
                .doubleCircle = CBool(xElemFootNotes.Element("DoubleCircle").Value)
                .boldCircle = CBool(xElemFootNotes.Element("BoldCircle").Value)
                .boldNormal = CBool(xElemFootNotes.Element("BoldNormal").Value)
                .superScriptLoc = CInt(xElemFootNotes.Element("SuperScriptLoc").Value)
                .fillTens = CBool(xElemFootNotes.Element("FillTens").Value)
                .fillHundreds = CBool(xElemFootNotes.Element("FillHundreds").Value)
                .circleColor = CInt(xElemFootNotes.Element("CircleColor").Value)
                .shrinkCircle = Decimal.Parse(xElemFootNotes.Element("ShrinkCircle").Value, CultureInfo.InvariantCulture)
                .shrink2Digits = Decimal.Parse(xElemFootNotes.Element("Shrink2Digits").Value, CultureInfo.InvariantCulture)
                .shrink3Digits = Decimal.Parse(xElemFootNotes.Element("Shrink3Digits").Value, CultureInfo.InvariantCulture)
            Catch ex As Exception
            End Try
        End With
    End Sub

    ''' <summary>
    ''' Returns one setup per child element of ThesisTemplateSetups, in document order. It returns
    ''' an empty list when that element has no children, and throws when the element itself is
    ''' absent.
    ''' </summary>
    Private Function GetThesisTemplateSetups() As List(Of ModTypeDef.TemplateSetup)
        Dim ts As ModTypeDef.TemplateSetup
        Dim setups As New List(Of ModTypeDef.TemplateSetup)
        Dim xElemSetup As XElement
        Dim xElemSetups As XElement = mruObj.mruXElem.Element("ThesisTemplateSetups")
        For Each xElemSetup In xElemSetups.Elements()
            ts = New ModTypeDef.TemplateSetup
            ' The array has upper bound 8, so nine slots, and AssignTemplateSetup leaves it
            ' unfilled.
            ts.tocStyles = New ModTypeDef.ThesisTocStyle(8) {}
            AssignTemplateSetup(ts, xElemSetup, True)
            setups.Add(ts)
        Next
        Return setups
    End Function

    Private Function CreateMruObject() As Mru
        ' An empty mruDir falls back to the per-user application data folder. Every later path is
        ' built from mruDir, so this must run before GetXmlCreationTime, GetUpdaterPath and
        ' GetVstorInstPath.
        If mruDir = "" Then
            mruDir = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
        End If
        Dim mruFullPath As String = mruDir & "\mru_nic.xdat"
        ' The folder is created only in ribbon mode. In other modes mruDir is expected to exist
        ' already.
        If created4mRibbon Then
            Directory.CreateDirectory(mruDir)
        End If
        Return New Mru(mruFullPath, 10)
    End Function

    ''' <summary>
    ''' When the settings file was first written; the trial period counts from it.
    ''' </summary>
    Private Function GetXmlCreationTime() As DateTime
        ' Uses the same file name as CreateMruObject, so the two must change together.
        Return File.GetCreationTime(mruDir & "\mru_nic.xdat")
    End Function

    ''' <summary>
    ''' Writes every setting that InitProps reads back at the next start.
    ''' </summary>
    Private Sub UpdateMru()
        ' Both calls go to the same mruObj. DisposeAddin runs this on its own thread and waits for
        ' it to finish.
        mruObj.UpdateMruXmlFile(FormColor, FnIndent, FnSepIndent, NumberStyle, NumberRule, FnSBV, FnSBU, QuickScrollDoc, CurTemplateSetupID, ThesisTemplateSetups)
        mruObj.UpdateMruXmlFileCircleNum(CircleNum)
    End Sub

    ' Single settings are written through to the file at once.
    Friend Sub UpdateMruXmlFileSerialNum(ByVal serialNum As String)
        ' Each wrapper below hands one value straight to mruObj and adds no checks of its own.
        mruObj.UpdateMruXmlFileSerialNum(serialNum)
    End Sub
    Friend Sub UpdateMruXmlFileNicId(ByVal nicId As String)
        mruObj.UpdateMruXmlFileNicId(nicId)
    End Sub
    Friend Sub UpdateMruXmlFileRegTime(ByVal regTime As String)
        mruObj.UpdateMruXmlFileRegTime(regTime)
    End Sub
    Friend Sub UpdateMruXmlFilePurchPeriod(ByVal purchPeriod As Integer)
        mruObj.UpdateMruXmlFilePurchPeriod(purchPeriod)
    End Sub
    Friend Sub UpdateMruXmlFileMisc(ByVal misc As String)
        mruObj.UpdateMruXmlFileMisc(misc)
    End Sub
    Friend Sub UpdateMruXmlFileFnsbW(ByVal fnsbw As String)
        mruObj.UpdateMruXmlFileFnsbW(fnsbw)
    End Sub
    Friend Sub UpdateMruXmlFileFnsbX(ByVal fnsbx As String)
        mruObj.UpdateMruXmlFileFnsbX(fnsbx)
    End Sub
    Friend Sub UpdateMruXmlFileWpsVersion(ByVal wpsVersion As Boolean)
        mruObj.UpdateMruXmlFileWpsVersion(wpsVersion)
    End Sub
    Friend Sub UpdateMruXmlFileCircleNum(ByVal cn As ModTypeDef.CircleNum)
        mruObj.UpdateMruXmlFileCircleNum(cn)
    End Sub

    Friend Sub RunVstorInst()
        Dim proc As Process
        ' Runs the installer from GetVstorInstPath with "/q". Completion is reported only through
        ' Process4RunVstorInst_Exited, which EnableRaisingEvents must be True for.
        Dim startInfo As New ProcessStartInfo(vstorInstPath, "/q")
        proc = New Process()
        Try
            proc.StartInfo = startInfo
            proc.EnableRaisingEvents = True
            AddHandler proc.Exited, AddressOf Process4RunVstorInst_Exited
            proc.Start()
        Catch ex As Exception
            MessageBox.Show(ex.Message, My.Resources.TadStrings.msgPrompt, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
            vstorInstCancelled = True
            vdForm.vstorInstalling = False
            vdForm.Close()
        End Try
    End Sub

    Private Sub RunUpdater()
        ' Starts the updater with "/S" and does not wait for it to exit.
        Dim startInfo As New ProcessStartInfo(updaterPath, "/S")
        Try
            Process.Start(startInfo)
        Catch ex As Exception
            MessageBox.Show(ex.Message, My.Resources.TadStrings.msgPrompt, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End Try
    End Sub

    ''' <summary>
    ''' The installer lives in the parent of mruDir, so mruDir "C:\A\B" gives
    ''' "C:\A\vstor_redist.exe". A root mruDir has no parent, and then FullName throws.
    ''' </summary>
    Private Function GetVstorInstPath() As String
        Dim parentDir As String = Directory.GetParent(mruDir).FullName
        Return Path.Combine(parentDir, "vstor_redist.exe")
    End Function

    Private Function GetUpdaterPath() As String
        Dim parentDir As String = Directory.GetParent(mruDir).FullName
        Return Path.Combine(parentDir, "updater.exe")
    End Function

    Private Sub ThreadDeleteUpdater(updaterPath As Object)
        ' A file still locked or running stays until a later start; an error here would end the program.
        Try
            If File.Exists(updaterPath.ToString()) Then
                File.Delete(updaterPath.ToString())
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors ThreadDeleteUpdater. Any delete failure is ignored, so the file simply stays.
    ''' </summary>
    Private Sub ThreadDeleteVstorInst(vstorInstPath As Object)
        Try
            If File.Exists(vstorInstPath.ToString()) Then
                File.Delete(vstorInstPath.ToString())
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub DeleteUpdater()
        ' The path is passed as the thread's start argument, which is why the worker takes Object.
        ' InitVars does not wait for this thread.
        Dim delThread As New Thread(AddressOf ThreadDeleteUpdater)
        SetCulture(delThread)
        delThread.Start(updaterPath)
    End Sub

    ''' <summary>
    ''' Synchronous variant with no Try, so a locked file raises its exception to the caller.
    ''' </summary>
    Private Sub DeleteUpdater2()
        If File.Exists(updaterPath.ToString()) Then
            File.Delete(updaterPath.ToString())
        End If
    End Sub

    Private Sub DeleteVstorInst()
        Dim delThread As New Thread(AddressOf ThreadDeleteVstorInst)
        SetCulture(delThread)
        delThread.Start(vstorInstPath)
    End Sub

    ''' <summary>
    ''' Synchronous variant of DeleteVstorInst. Errors reach the caller.
    ''' </summary>
    Private Sub DeleteVstorInst2()
        If File.Exists(vstorInstPath.ToString()) Then
            File.Delete(vstorInstPath.ToString())
        End If
    End Sub

    Private Sub InitVars()
        '1. 初始化MRU（most recently used, 最近使用的文件）文件路径
        If curDir = "" Then curDir = System.Windows.Forms.Application.StartupPath
        photoDir = curDir & "\Photos\" '指定图片的根目录
        ' IIf evaluates both branches, so GetScreenScale runs even when the result is discarded in
        ' favour of 1.0.
        scaleDpi = IIf(created4mRibbon, GetScreenScale(), 1.0F)
        scaleDpi2 = GetScreenScale2()
        ' Must come before the next three lines, because CreateMruObject fills mruDir, which they
        ' all read.
        mruObj = CreateMruObject() 'read from the file 
        ' Stored with the invariant culture and later passed to both CheckData4Purch2 calls, so
        ' its text form does not depend on the user's locale.
        xmlCt = GetXmlCreationTime().ToString(CultureInfo.InvariantCulture)
        updaterPath = GetUpdaterPath()
        vstorInstPath = GetVstorInstPath()
        'delete updater & vstorInst asynchronously
        DeleteUpdater()
        DeleteVstorInst()
        Dim mruXElem As XElement = mruObj.mruXElem
        '2. 在Addin情况下设置wpsVersion参数
        If Not created4mRibbon Then
            Dim commandLineArgs As String()
            ' The first element is the program path, so a length of 2 means exactly one argument.
            ' Any single argument marks an add-in start, but only "AddinWps" sets wpsVersion.
            ' Otherwise wpsVersion keeps the value it already had.
            commandLineArgs = System.Environment.GetCommandLineArgs()
            If Not IsNothing(commandLineArgs) AndAlso commandLineArgs.Length = 2 Then
                startedViaAddin = True
                If commandLineArgs(1) = "AddinWps" Then
                    wpsVersion = True
                End If
                ' The mode given on the command line is saved, so a later start without arguments
                ' reads it back in the Else branch.
                UpdateMruXmlFileWpsVersion(wpsVersion)
            Else
                wpsVersion = CBool(mruXElem.Element("WpsVersion").Value)
            End If
            UpdateText4SwitchWord2Wps()
        End If

        '3. 读取机器码，从mru文件中
        '3a. Init common variables for both version
        Registered = False
        ' All three flags are cleared before the stored serial is judged, so the outcome below
        ' depends only on the file.
        TryIt = False
        RegWhileTryIt = False
        If Not created4mRibbon Then
            Dim emailTry As String,
                emailReg As String,
                timeReg As String,
                purchPeriod As Integer,
                bTrialSN As Boolean, miscFromFile As String
            ' Reading the stored serial and its related values throws if any of these tags is
            ' missing.
            rc = mruXElem.Element("SerialNumber").Value 'null even if the file exists
            miscFromFile = mruXElem.Element("Miscellaneous").Value
            timeReg = mruXElem.Element("RegTime").Value
            purchPeriod = CInt(mruXElem.Element("PurchPeriod").Value)
            If ChkPattern4PurchSN(rc) Then
                'Check whether the current 'rc' is a valid rc on this machine, it's time-consuming
                'So the file holds the checked result for this rc on this machine
                If CheckData4Purch2(rc, IIf(enVersion, "E", "S"), "T", miscFromFile, xmlCt) Then
                    Registered = True
                    UpdateNicId_()
                    UpdateMruXmlFileMisc("l") 'l means local machine valid sn, and coming from the file=>set the appropriate color for the serial number label in the registration form
                ElseIf CheckNicId4Rc(rc) Then
                    If checkData4PurchFailed Then 'why failed? because of hwid, so dispose pattern4NicId
                        UpdateNicId() 'dispose from the mru file
                        RegenRC()
                    ElseIf CheckPurchPeriodExpired(timeReg, purchPeriod) Then 'the .mru file has been less because of the DB reset
                        'Note the following statement may succeed, whatever it is, we'd go offline for registration 
                        UpdateNicId() 'dispose from the mru file
                        RegenRC()
                    Else
                        Registered = True
                        onLine = False
                    End If
                Else 'not match the pattern4NicId
                    'at most times, the trial serial will be banned, then trialed without serial number
                    'if the code is running here, it means the 7days trial for purch version has time out
                    RegenRC() 'dispose from the mru file, download a new xml content, then reges
                End If
            ElseIf ChkPattern4TrialSN(rc) Then
                ' A trial-pattern serial is only flagged here. It is used below to pre-fill the
                ' trial form.
                bTrialSN = True
            End If 'the last element of the octuple-condition statement
            emailTry = mruXElem.Element("EmailTC").Value
            emailReg = mruXElem.Element("EmailRC").Value
            ' Unregistered starts always see the modal form before setup continues. The serial is
            ' passed on only when it matched the trial pattern; otherwise the form gets an empty
            ' one.
            If Not Registered Then
                FormColor = CInt(mruXElem.Element("FormColor").Value) 'optional
                '第一次显示，用于未注册情形，已注册要注册需使用RegisterTAD()
                If bTrialSN Then '免费试用
                    '这里采用的模态对话框
                    regTryForm = New RegistrationTrialForm(emailTry, emailReg, rc)
                Else '无效的或空的（TrialSN机器不一样）
                    regTryForm = New RegistrationTrialForm(emailTry, emailReg, "")
                End If
                ' ShowDialog blocks, so the font and key tables below are built only after the
                ' form closes.
                regTryForm.ShowDialog()
                DisposeFormAndEmptySpace(regTryForm)
            End If
        End If 'Not created4mRibbon
        ' Releases this local reference only. mruObj still holds the document.
        mruXElem = Nothing

        '4. 添加到映射表
        'Setup the mapping table for font name and size
        dicModifier.Add("Alt", MOD_ALT)
        dicModifier.Add("Ctrl", MOD_CONTROL)
        dicModifier.Add("Shift", MOD_SHIFT)
        ' Key, type DVK
        Dim fontSize As String() = Nothing,
            arrKey As String() = Nothing, arrKeyCode As UShort() = Nothing
        Dim fontPt() As Single = Nothing
        ' Add throws on a duplicate key, so this part of InitVars can run only once per form
        ' unless the dictionaries are emptied first. The English list has 21 sizes.
        If enVersion Then
            fontSize = {"5", "5.5", "6.5", "7.5", "8", "9", "10", "10.5",
                        "11", "12", "14", "16", "18", "20", "22", "24", "26", "28", "36", "48", "72"}
            'point unit is 1/72 inch
            fontPt = {5.0F, 5.5F, 6.5F, 7.5F, 8.0F, 9.0F, 10.0F, 10.5F,
                      11.0F, 12.0F, 14.0F, 16.0F, 18.0F, 20.0F, 22.0F, 24.0F, 26.0F, 28.0F, 36.0F, 48.0F, 72.0F}
        Else
            ' The Chinese list has 16 named sizes followed by the same 21 numeric ones, 37 in all,
            ' and fontPt matches it entry for entry. For example, "小四(12)" maps to 12.0. Keeping
            ' the named labels distinct from the numeric ones avoids duplicate keys.
            fontSize = {"初号(42)", "小初(36)", "一号(26)", "小一(24)", "二号(22)", "小二(18)",
                        "三号(16)", "小三(15)", "四号(14)", "小四(12)", "五号(10.5)", "小五(9)",
                        "六号(7.5)", "小六(6.5)", "七号(5.5)", "八号(5)",
                        "5", "5.5", "6.5", "7.5", "8", "9", "10", "10.5",
                        "11", "12", "14", "16", "18", "20", "22", "24", "26", "28", "36", "48", "72"
            }
            fontPt = {42.0F, 36.0F, 26.0F, 24.0F, 22.0F, 18.0F,
                      16.0F, 15.0F, 14.0F, 12.0F, 10.5F, 9.0F,
                      7.5F, 6.5F, 5.5F, 5.0F,
                      5.0F, 5.5F, 6.5F, 7.5F, 8.0F, 9.0F, 10.0F, 10.5F,
                      11.0F, 12.0F, 14.0F, 16.0F, 18.0F, 20.0F, 22.0F, 24.0F, 26.0F, 28.0F, 36.0F, 48.0F, 72.0F}
        End If
        ' The loop is bounded by fontPt, so fontSize must be at least as long. Any entry added to
        ' one list must be added to the other at the same index.
        For i As Integer = 0 To UBound(fontPt)
            dicFontSize.Add(fontSize(i), fontPt(i))
        Next i
        ' Codes and names are paired by index, 91 of each. The loop reads arrKey at every index of
        ' arrKeyCode, so both lists must change together.
        arrKeyCode = {&H30US, &H31US, &H32US, &H33US, &H34US, &H35US, &H36US, &H37US, &H38US, &H39US,
        &H60US, &H61US, &H62US, &H63US, &H64US, &H65US, &H66US, &H67US, &H68US, &H69US, &H6BUS, &H6DUS, &H6AUS, &H6FUS,
        &H41US, &H42US, &H43US, &H44US, &H45US, &H46US, &H47US, &H48US, &H49US, &H4AUS, &H4BUS, &H4CUS,
        &H4DUS, &H4EUS, &H4FUS, &H50US, &H51US, &H52US, &H53US, &H54US, &H55US, &H56US, &H57US, &H58US, &H59US, &H5AUS,
        &H70US, &H71US, &H72US, &H73US, &H74US, &H75US, &H76US, &H77US, &H78US, &H79US, &H7AUS, &H7BUS,
        &HC0US, &H1BUS, &H24US, &H23US, &H2DUS, &H2EUS, &HBDUS, &HBBUS, &H8US, &HDBUS, &HDDUS, &H14US, &H90US, &HDCUS, &HBAUS, &HDEUS, &HDUS, &HBCUS, &HBEUS, &HBFUS, &H5BUS,
        &H20US, &H21US, &H22US, &H26US, &H28US, &H25US, &H27US, &H9US}
        arrKey = {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9",
        "Num 0", "Num 1", "Num 2", "Num 3", "Num 4", "Num 5", "Num 6", "Num 7", "Num 8", "Num 9", "Num +", "Num -", "Num *", "Num /",
        "A", "B", "C", "D", "E", "F", "G", "H", "I", "J", "K", "L", "M",
        "N", "O", "P", "Q", "R", "S", "T", "U", "V", "W", "X", "Y", "Z",
        "F1", "F2", "F3", "F4", "F5", "F6", "F7", "F8", "F9", "F10", "F11", "F12",
        "`", "Esc", "Home", "End", "Insert", "Delete", "-", "=", "Backspace", "[", "]", "CapsLock", "NumLock", "\", ";", "'", "Enter", ",", ".", "/", "Win", "Space", "PageUp", "PageDown", "UpArrow", "DownArrow", "LeftArrow", "RightArrow", "Tab"
        }
        For i As Integer = 0 To UBound(arrKeyCode)
            dicKeyCode.Add(arrKeyCode(i), arrKey(i))
        Next i
    End Sub

    ''' <summary>
    ''' The screen is split into thirds across and halves down, and the form is centred in one
    ''' corner cell. Values 0 and 1 pick the left or right third of the top half; 2 and 3 pick the
    ''' bottom half. For a 1920x1080 working area and a 300x200 form, case 0 gives x=(640-300)/2=170
    ''' and y=(540-200)/2=170, while case 3 gives (1450, 710).
    ''' </summary>
    Private Function GetDrawerStartLoc(DrawerStartPos As Integer) As Point
        Dim startLoc As Point
        Select Case DrawerStartPos
            Case 0
                Return New Point(CInt((My.Computer.Screen.WorkingArea.Width / 3 - Me.Width) / 2),
                                 CInt((My.Computer.Screen.WorkingArea.Height / 2 - Me.Height) / 2))
            Case 1
                Return New Point(CInt(My.Computer.Screen.WorkingArea.Width * 2 / 3 + (My.Computer.Screen.WorkingArea.Width / 3 - Me.Width) / 2),
                                 CInt((My.Computer.Screen.WorkingArea.Height / 2 - Me.Height) / 2))
            Case 2
                Return New Point(CInt((My.Computer.Screen.WorkingArea.Width / 3 - Me.Width) / 2),
                                 CInt(My.Computer.Screen.WorkingArea.Height / 2 + (My.Computer.Screen.WorkingArea.Height / 2 - Me.Height) / 2))
            Case 3
                Return New Point(CInt(My.Computer.Screen.WorkingArea.Width * 2 / 3 + (My.Computer.Screen.WorkingArea.Width / 3 - Me.Width) / 2),
                                 CInt(My.Computer.Screen.WorkingArea.Height / 2 + (My.Computer.Screen.WorkingArea.Height / 2 - Me.Height) / 2))
        End Select
        ' Any other value returns the default Point, the screen's top-left corner.
        Return startLoc
    End Function

    ''' <summary>
    ''' Clears the open flag and the closed-by-user flag, then removes the hooks that OpenDrawer
    ''' registered. The two calls should stay paired.
    ''' </summary>
    Private Sub CloseDrawer()
        bDrawerOpen = False
        bPrizeClosedByUser = False
        UnregHooks()
    End Sub

    Private Sub OpenDrawer()
        bDrawerOpen = True
        RegHooks()
    End Sub

    ''' <summary>
    ''' The settings are written on a separate thread prepared by SetCulture. Join blocks the caller
    ''' until the file write finishes.
    ''' </summary>
    Public Sub DisposeAddin()
        Dim mruThread As New Thread(AddressOf UpdateMru)
        SetCulture(mruThread)
        mruThread.Start()
        mruThread.Join()
    End Sub

    Public Sub AddinRegisterTAD()
        ' A registration made during a trial also counts as already registered.
        If Registered OrElse RegWhileTryIt Then
            TadShowMsg(My.Resources.TadStrings.msgAlreadyReged, My.Resources.TadStrings.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Asterisk, Me)
        Else
            ' The flag is set before the form opens, and the form starts with empty emails and
            ' serial.
            registeringWhileTry = True
            Dim regForm As New RegistrationTrialForm("", "", "")
            regForm.ShowDialog()
            DisposeFormAndEmptySpace(regForm)
        End If
    End Sub

    ''' <summary>
    ''' This is the add-in counterpart of step 3 in InitVars, with the same branches. It needs
    ''' mruObj and xmlCt from InitVars. Any exception, such as a missing tag, is shown as a message
    ''' instead of being raised.
    ''' </summary>
    Public Sub RegTryAddin()
        Dim emailReg As String, emailTry As String, miscFromFile As String
        Dim bTrialSN As Boolean = False
        ' A True result skips all serial checks and the registration form.
        If InitWelnetroAddin() Then
            Exit Sub
        End If
        Dim purchPeriod As Integer
        Dim timeReg As String
        Try
            Dim mruXElem As XElement = mruObj.mruXElem
            Registered = False
            TryIt = False
            RegWhileTryIt = False
            rc = mruXElem.Element("SerialNumber").Value
            miscFromFile = mruXElem.Element("Miscellaneous").Value
            timeReg = mruXElem.Element("RegTime").Value
            purchPeriod = CInt(mruXElem.Element("PurchPeriod").Value)
            If ChkPattern4PurchSN(rc) Then
                If CheckData4Purch2(rc, IIf(enVersion, "E", "S"), "T", miscFromFile, xmlCt) Then
                    Registered = True
                    UpdateNicId_()
                    UpdateMruXmlFileMisc("l")
                ElseIf CheckNicId4Rc(rc) Then
                    If checkData4PurchFailed Then
                        UpdateNicId()
                        RegenRC()
                    ElseIf CheckPurchPeriodExpired(timeReg, purchPeriod) Then
                        UpdateNicId()
                        RegenRC()
                    Else
                        Registered = True
                        onLine = False
                    End If
                Else
                    RegenRC()
                End If
            ElseIf ChkPattern4TrialSN(rc) Then
                bTrialSN = True
            End If
            emailTry = mruXElem.Element("EmailTC").Value
            emailReg = mruXElem.Element("EmailRC").Value
            ' As in InitVars, the modal form appears only when none of the branches above set
            ' Registered.
            If Not Registered Then
                FormColor = CInt(mruXElem.Element("FormColor").Value)
                If bTrialSN Then
                    regTryForm = New RegistrationTrialForm(emailTry, emailReg, rc)
                Else
                    regTryForm = New RegistrationTrialForm(emailTry, emailReg, "")
                End If
                regTryForm.ShowDialog()
                DisposeFormAndEmptySpace(regTryForm)
            End If
            mruXElem = Nothing
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the font names, language and version from wdObj. The reads happen in this order, so a
    ''' failure leaves the later ones unset.
    ''' </summary>
    Public Sub PrepareAddin()
        Try
            ArrFontNames = wdObj.FontNames
            WordLanguage = CType(wdObj.Language, Word.WdLanguageID)
            WordVersion = wdObj.Version
        Catch ex As Exception
            ' The error caption names WPS or Word according to wpsVersion, which InitVars sets in
            ' add-in mode.
            Dim caption As Object = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
            TadShowMsg(ex.Message, caption, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, Nothing)
        End Try
    End Sub

End Class
