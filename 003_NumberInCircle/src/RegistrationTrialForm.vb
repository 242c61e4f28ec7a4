' Drives a registration and trial dialog: when shown, it fetches a machine-bound trial code from
' the home server; it also lets the user enter or buy a registration code and records the outcome
' on TAD.mf and in its MRU XML file. The period and user selections feed both the price tooltip on
' btnGetRC and the payment URL. Several parallel Select Case blocks map cboPeriods.SelectedIndex
' to prices and day counts, so they must stay in step with the item order set by
' LoadItems4cboPeriods. A generated registration code is kept in a text file under the user's
' application data, so the code paid for is the one shown next time. Many steps branch on
' MainForm.enVersion, which decides language, visible controls, period list and payment path, and
' text inputs use their Tag as grey placeholder text.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Net
Imports System.Management
Public Class RegistrationTrialForm
    Dim domainNames() As String

    ''' <summary>
    ''' Sets the UI culture before InitializeComponent so the designer code loads resources for the
    ''' chosen language. Non-empty arguments prefill the two e-mail combos and the trial code box.
    ''' Each prefilled control gets the normal text colour first, because ShowPrompt later greys
    ''' only empty controls and HidePrompt restores colour only when the text equals the Tag.
    ''' </summary>
    Public Sub New(Optional emailTC As String = "", Optional emailRC As String = "", _
                   Optional tc As String = "")

        If MainForm.enVersion Then
            Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("en-US")
        Else
            Threading.Thread.CurrentThread.CurrentUICulture = New System.Globalization.CultureInfo("zh-CN")
        End If

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If emailTC <> "" Then
            cboEmailTC.ForeColor = Color.FromKnownColor(KnownColor.WindowText)
            cboEmailTC.Text = emailTC
        End If

        If emailRC <> "" Then
            cboEmailRC.ForeColor = Color.FromKnownColor(KnownColor.WindowText)
            cboEmailRC.Text = emailRC
        End If

        ' A prefilled trial code leaves txtTC non-empty, which makes RegistrationTrialForm_Shown
        ' skip asking the server for a new one.
        If tc <> "" Then
            txtTC.ForeColor = Color.FromKnownColor(KnownColor.WindowText)
            txtTC.Text = tc
        End If

    End Sub

    ''' <summary>
    ''' Builds the Chinese price tooltip for btnGetRC from GetTotalPrice and GetSupportPeriod, with
    ''' invoice wording that follows rdoPersonal. It is re-run when the period, user count, day
    ''' count or coupon option changes.
    ''' </summary>
    Private Sub UpdateTooltip4TotalPrice()
        Dim tipText As String
        Dim invoiceTitle As String
        Dim supportPeriod As String

        Dim totalPrice As String = GetTotalPrice()
        supportPeriod = GetSupportPeriod()

        If rdoPersonal.Checked Then
            invoiceTitle = "抬头为个人姓名的"
        Else
            invoiceTitle = "抬头为企业名称的"
        End If

        ' totalPrice is text here and is converted to a number for the comparison. Totals above 40
        ' get the wording with after-sales support, upgrades and an electronic invoice. For
        ' example, one month at 19 for one user gives 19 and the shorter text, while three users
        ' give 57 and the full text.
        If totalPrice > 40 Then
            tipText = "售价 ¥" & totalPrice & "，含" & supportPeriod & "售后和升级，提供" & invoiceTitle & "电子发票；" & vbCrLf & "单击后打开支付页面，支付后即可注册。"
        Else
            tipText = "售价 ¥" & totalPrice & "，不含售后和升级，，不提供电子发票；" & vbCrLf & "单击后打开支付页面，支付后即可注册。"
        End If

        ToolTip1.SetToolTip(btnGetRC, tipText)
    End Sub

    ''' <summary>
    ''' The English tooltip shows only the total. GetTotalPriceEn returns it as text, so 2.95 for
    ''' two users appears as 5.9.
    ''' </summary>
    Private Sub UpdateTooltip4TotalPriceEn()

        Dim totalPrice As String
        Dim tipText As String

        totalPrice = GetTotalPriceEn()

        tipText = "Price $" & totalPrice & vbCrLf & "Click to open the order page."

        ToolTip1.SetToolTip(btnGetRC, tipText)
    End Sub

    ''' <summary>
    ''' Maps cboPeriods.SelectedIndex to the Chinese period name used in the tooltip. Indexes 0 to 5
    ''' follow the personal list built by LoadItems4cboPeriods. Any other index, including -1 when
    ''' nothing is selected, falls back to the day count from nudNdays, as in " 7 天" for seven days.
    ''' </summary>
    Private Function GetSupportPeriod() As String
        Dim period As String

        Select Case cboPeriods.SelectedIndex
            Case 0
                period = "一年"
            Case 1
                period = "两年"
            Case 2
                period = "五年"
            Case 3
                period = "永久"
            Case 4
                period = "一月"
            Case 5
                period = "一季"
            Case Else
                period = " " & nudNdays.Value.ToString() & " 天"
        End Select

        Return period
    End Function

    ''' <summary>
    ''' Returns the per-user price times nudUserCnt, as a string. Personal buyers use the six-entry
    ''' table that matches the personal period list, and Case Else charges one unit per day from
    ''' nudNdays. Corporate buyers have only three periods, so index 2 and anything higher costs
    ''' 199. Example: personal, two years (index 1), three users gives 99 × 3 = 297.
    ''' </summary>
    Private Function GetTotalPrice() As String
        Dim userCnt As Integer
        Dim singlePrice As Integer

        If rdoPersonal.Checked Then
            If chkCoupon.Checked Then
                Select Case cboPeriods.SelectedIndex
                    Case 0
                        singlePrice = 59
                    Case 1
                        singlePrice = 99
                    Case 2
                        singlePrice = 199
                    Case 3
                        singlePrice = 299
                    Case 4
                        singlePrice = 19
                    Case 5
                        singlePrice = 39
                    Case Else
                        singlePrice = nudNdays.Value
                End Select
            Else
                Select Case cboPeriods.SelectedIndex
                    Case 0
                        singlePrice = 59
                    Case 1
                        singlePrice = 99
                    Case 2
                        singlePrice = 199
                    Case 3
                        singlePrice = 299
                    Case 4
                        singlePrice = 19
                    Case 5
                        singlePrice = 39
                    Case Else
                        singlePrice = nudNdays.Value
                End Select
            End If
        Else
            Select Case cboPeriods.SelectedIndex
                Case 0
                    singlePrice = 59
                Case 1
                    singlePrice = 99
                Case Else
                    singlePrice = 199
            End Select
        End If

        ' rdoPersonal_CheckedChanged limits this count to 1–5 for personal buyers and 2–100 for
        ' corporate buyers.
        userCnt = nudUserCnt.Value

        Return singlePrice * userCnt
    End Function

    ''' <summary>
    ''' English prices are per user and held as Double. Index 0 and 1 are the one- and two-year
    ''' entries, and every other index is the lifetime entry of the three-item English list.
    ''' Example: two years for three users gives 5 × 3 = 15, returned as "15".
    ''' </summary>
    Private Function GetTotalPriceEn() As String
        Dim userCnt As Integer
        Dim singlePrice As Double

        Select Case cboPeriods.SelectedIndex
            Case 0
                singlePrice = 2.95
            Case 1
                singlePrice = 5
            Case Else
                singlePrice = 13.95
        End Select

        userCnt = nudUserCnt.Value

        Return singlePrice * userCnt
    End Function



    ''' <summary>
    ''' Prefers the code saved by SaveRC, so a code already sent to the payment page is shown again
    ''' when the form reopens. A fresh code is generated only when the file is missing or holds
    ''' nothing but blanks.
    ''' </summary>
    Private Function GetRC() As String
        Dim RC As String

        RC = GetRC4mFile()
        If RC = "" Then
            RC = TAD.mf.GenerateRC()
        End If

        Return RC
    End Function

    ''' <summary>
    ''' Reads the whole file under the current user's application data directory and trims it. A
    ''' missing file yields an empty string, which GetRC treats as no saved code. Encoding.Default
    ''' matches the encoding SaveRC writes with, so the text round-trips.
    ''' </summary>
    Friend Function GetRC4mFile() As String
        Dim appPath As String
        Dim filePath As String
        Dim snStr As String

        appPath = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
        filePath = Path.Combine(appPath, "注册码.txt")
        If File.Exists(filePath) Then
            Using streader As New StreamReader(filePath, Encoding.Default)
                snStr = streader.ReadToEnd.Trim
            End Using
        Else
            Return ""
        End If

        Return snStr
    End Function

    ''' <summary>
    ''' Overwrites (append is False) the file that GetRC4mFile reads, using the trimmed text of
    ''' txtRC. btnGetRC_Click calls this just before opening the payment page, so the saved code is
    ''' the one carried in the payment URL.
    ''' </summary>
    Friend Sub SaveRC()
        Dim appPath As String
        Dim filePath As String

        appPath = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
        filePath = Path.Combine(appPath, "注册码.txt")
        Using swriter As New StreamWriter(filePath, False, System.Text.Encoding.Default)
            swriter.Write(txtRC.Text.Trim)
        End Using

    End Sub

    ''' <summary>
    ''' Builds a payment-page URL like GetRCviaAlipay, but under the "/Aly/" path and with an extra
    ''' Token parameter. cboPeriods.SelectedIndex becomes a day count: 0→365, 1→730, 2→1825,
    ''' 3→20000, 4→30, 5→90, otherwise nudNdays. AffiID depends on TAD.mf.affiVersion and chkCoupon:
    ''' it is the coupon text when a coupon is used, a fixed identifier otherwise, and empty outside
    ''' the affiliate build.
    ''' </summary>
    Friend Sub GetRCviaAlypay(token As String)
        Dim affiID As String
        Dim snType As String
        Dim wordTWpsF As String
        Dim period As String
        Dim userCnt As String
        Dim url As String
        Dim userPersonal As String
        Dim rc As String
        Dim coupon As String

        rc = txtRC.Text.Trim
        coupon = txtCoupon.Text.Trim
        snType = "S"
        wordTWpsF = "T"
        period = nudNdays.Value.ToString()

        If TAD.mf.affiVersion Then
            If chkCoupon.Checked Then
                Select Case cboPeriods.SelectedIndex
                    Case 0
                        period = "365"
                        affiID = coupon
                    Case 1
                        period = "730"
                        affiID = coupon
                    Case 2
                        period = "1825"
                        affiID = coupon
                    Case 3
                        period = "20000"
                        affiID = coupon
                    Case 4
                        period = "30"
                        affiID = coupon
                    Case 5
                        period = "90"
                        affiID = coupon
                    Case Else
                        period = nudNdays.Value.ToString()
                        affiID = coupon
                End Select
            Else
                Select Case cboPeriods.SelectedIndex
                    Case 0
                        period = "365"
                        affiID = "LXLY05"
                    Case 1
                        period = "730"
                        affiID = "LXLY05"
                    Case 2
                        period = "1825"
                        affiID = "LXLY05"
                    Case 3
                        period = "20000"
                        affiID = "LXLY05"
                    Case 4
                        period = "30"
                        affiID = "LXLY05"
                    Case 5
                        period = "90"
                        affiID = "LXLY05"
                    Case Else
                        period = nudNdays.Value.ToString()
                        affiID = "LXLY05"
                End Select
            End If
        Else
            Select Case cboPeriods.SelectedIndex
                Case 0
                    period = "365"
                    affiID = ""
                Case 1
                    period = "730"
                    affiID = ""
                Case 2
                    period = "1825"
                    affiID = ""
                Case 3
                    period = "20000"
                    affiID = ""
                Case 4
                    period = "30"
                    affiID = ""
                Case 5
                    period = "90"
                    affiID = ""
                Case Else
                    period = nudNdays.Value.ToString()
                    affiID = ""
            End Select
        End If
        ' The period is written to the MRU XML file before the browser opens, so it is recorded
        ' whether or not the payment is completed.
        TAD.mf.UpdateMruXmlFilePurchPeriod(period)
        userCnt = nudUserCnt.Value.ToString()
        ' Boolean.ToString sends "True" or "False" as the Personal parameter.
        userPersonal = rdoPersonal.Checked.ToString()

        url = TAD.mf.urlHome & "/Aly/alypay/nic/page.pay.asp?"
        url &= "RC=" & rc
        url &= "&SnType=" & snType
        url &= "&WordTWpsF=" & wordTWpsF
        url &= "&AffiID=" & affiID
        url &= "&Period=" & period
        url &= "&UserCnt=" & userCnt
        url &= "&Personal=" & userPersonal
        url &= "&Token=" & token

        Try
            ' Process.Start with a URL hands it to the shell's default handler. Any exception is
            ' shown in a message box instead of propagating out of the click.
            Process.Start(url)
        Catch ex As Exception
            TAD.mf.TadShowMsg(ex.Message, My.Resources.TadStrings.msgException, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the payment page for the code in txtRC. The period index becomes days the same way as
    ''' in GetRCviaAlypay, for example 365 for one year and 20000 for lifetime. The affiliate name
    ''' comes from TAD.mf.GetAffiNameCh4mUtils, and the user count and personal flag are appended.
    ''' Example: two years for two personal users adds Period=730, UserCnt=2 and Personal=True.
    ''' </summary>
    Private Sub GetRCviaAlipay()
        Dim affiID As String
        Dim snType As String
        Dim wordTWpsF As String
        Dim period As String
        Dim userCnt As String
        Dim url As String
        Dim isPersonal As String
        Dim rc As String

        rc = txtRC.Text.Trim
        period = nudNdays.Value.ToString()
        snType = "S"
        wordTWpsF = "T"
        affiID = TAD.mf.GetAffiNameCh4mUtils()
        Select Case cboPeriods.SelectedIndex
            Case 0
                period = "365"
            Case 1
                period = "730"
            Case 2
                period = "1825"
            Case 3
                period = "20000"
            Case 4
                period = "30"
            Case 5
                period = "90"
            Case Else
                period = nudNdays.Value.ToString()
        End Select
        TAD.mf.UpdateMruXmlFilePurchPeriod(period)
        userCnt = nudUserCnt.Value.ToString()
        isPersonal = rdoPersonal.Checked.ToString()

        url = TAD.mf.urlHome & "/Ali/alipay/nic/page.pay.asp?"
        url &= "RC=" & rc
        url &= "&SnType=" & snType
        url &= "&WordTWpsF=" & wordTWpsF
        url &= "&AffiID=" & affiID
        url &= "&Period=" & period
        url &= "&UserCnt=" & userCnt
        url &= "&Personal=" & isPersonal

        Try
            Process.Start(url)
        Catch ex As Exception
            TAD.mf.TadShowMsg(ex.Message, My.Resources.TadStrings.msgException, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
        End Try

    End Sub

    ''' <summary>
    ''' A coupon is exactly six digits or upper-case Latin letters; lower case fails, so "ab12cd" is
    ''' rejected while "AB12CD" passes. Only the format is checked here; btnGetRC_Click then asks
    ''' TAD.mf.CheckCoupon4Purch whether the coupon is accepted.
    ''' </summary>
    Private Function CheckCouponFormat(coupon As String) As Boolean
        Dim pattern As Regex

        pattern = New Regex("^[\dA-Z]{6}$")
        If pattern.IsMatch(coupon) Then
            Return True
        End If

        Return False
    End Function


    Private Function CheckEmailFormat(email As String) As Boolean
        Dim pattern As Regex

        pattern = New Regex("^[\w\.\-]+@[\w\-]+(\.\w{2,4})+$")
        If pattern.IsMatch(email) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Accepts exactly three digits or upper-case letters.
    ''' </summary>
    Private Function CheckVCformat(vc As String) As Boolean
        Dim pattern As Regex

        pattern = New Regex("^[\dA-Z]{3}$")
        If pattern.IsMatch(vc) Then
            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' A registration code is five groups of six digits or upper-case letters joined by hyphens, 34
    ''' characters in all. ModifyRC inserts these hyphens into a 30-character paste so that it can
    ''' pass.
    ''' </summary>
    Private Function CheckRCformat(rc As String)
        Dim pattern As Regex

        pattern = New Regex("^([\dA-Z]{6}-){4}[\dA-Z]{6}$")
        If pattern.IsMatch(rc) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' A trial code is five groups of five characters joined by hyphens, 29 characters in all.
    ''' GetTCandPostUUID uses this test to tell a trial code from any other server reply.
    ''' </summary>
    Private Function CheckTCformat(tc As String)
        Dim pattern As Regex

        pattern = New Regex("^([\dA-Z]{5}-){4}[\dA-Z]{5}$")
        If pattern.IsMatch(tc) Then
            Return True
        End If

        Return False
    End Function


    ''' <summary>
    ''' Besides showing the message, stores it in msgGetTCfail so that btnTry_Click can repeat it
    ''' while the trial code box is still empty.
    ''' </summary>
    Private Sub ShowMsg4GetTCexception()
        TAD.mf.TadShowMsg(My.Resources.TadStrings.msg4GetTCexception, My.Resources.TadStrings.msgException, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
        msgGetTCfail = My.Resources.TadStrings.msg4GetTCexception
    End Sub

    Private Sub ShowMsg4GetRCexception()
        TAD.mf.TadShowMsg(My.Resources.TadStrings.msg4GetRCexception, My.Resources.TadStrings.msgException, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub

    Private Sub ShowMsg4OpenFormBuyRCexception()
        TAD.mf.TadShowMsg(My.Resources.TadStrings.msg4OpenFormBuyRCException, My.Resources.TadStrings.msgException, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub

    ''' <summary>
    ''' Replaces the last eight characters of the machine UUID with the first eight characters of
    ''' the first disk's serial number from Win32_DiskDrive. The value sent to the server thus
    ''' depends on both the system product UUID and the disk. For a 32-character UUID, the result
    ''' keeps characters 1–24 and appends eight serial characters, staying 32 long. When the serial
    ''' is empty or shorter than eight characters, the UUID is returned unchanged.
    ''' </summary>
    Private Function ModifyUuid(uuid As String) As String
        Dim mgmtClass As ManagementClass
        Dim hardDiskDrive As ManagementObject
        Dim serialNum As String = ""
        Dim newUuid As String
        Dim uuidNew As String
        Dim hardDiskNum As String

        mgmtClass = New ManagementClass("Win32_DiskDrive")
        ' Only the first instance enumerated is read; Exit For leaves right after it.
        For Each hardDiskDrive In mgmtClass.GetInstances()
            ' A missing SerialNumber value becomes an empty string through Trim, which the length
            ' check below catches.
            serialNum = Trim(CType(hardDiskDrive("SerialNumber"), String))
            Exit For
        Next

        If serialNum = "" OrElse serialNum.Length < 8 Then
            Return uuid
        End If

        newUuid = uuid.Substring(0, uuid.Length - 8)
        hardDiskNum = serialNum.Substring(0, 8)
        uuidNew = newUuid & hardDiskNum

        Return uuidNew
    End Function


    ''' <summary>
    ''' Reads the UUID of the first Win32_ComputerSystemProduct instance and strips its hyphens, so
    ''' a standard 36-character UUID in five groups becomes 32 characters.
    ''' </summary>
    Private Function GetComputerUuid() As String
        Dim mgmtClass As ManagementClass
        Dim computerSystemProduct As ManagementObject
        Dim strs() As String
        Dim UUID As String = ""
        Dim fullStr As String = ""
        Dim strSegmentNum As Integer
        Dim i As Integer

        ' Where WMI cannot answer, the machine has no UUID here, which the caller reports.
        Try
            mgmtClass = New ManagementClass("Win32_ComputerSystemProduct")
            For Each computerSystemProduct In mgmtClass.GetInstances()
                UUID = Trim(CType(computerSystemProduct("UUID"), String))
                Exit For
            Next
        Catch ex As Exception
        End Try


        If UUID = "" Then
            Return ""
        End If

        ' Splitting on '-' and joining the pieces removes every hyphen; a UUID without hyphens
        ' comes back unchanged.
        strs = UUID.Split("-"c)
        strSegmentNum = strs.Length
        For i = 0 To strSegmentNum - 1
            fullStr = fullStr & strs(i)
        Next

        Return fullStr
    End Function

    ''' <summary>
    ''' Sends the e-mail text, code type, adjusted machine UUID and affiliate name to the server's
    ''' trial endpoint and reads the plain-text reply. A reply in trial-code format goes into txtTC,
    ''' and any other reply is kept in msgGetTCfail. A failed request or read pauses 500 ms and
    ''' calls this method again, until numTries4GetTC runs out and ShowMsg4GetTCexception is shown.
    ''' </summary>
    Private Sub GetTCandPostUUID(ByVal email As String, ByVal snType As String)
        Dim affiName As String
        Dim uuidComputer As String
        Dim msg As String
        Dim response As HttpWebResponse
        Dim responseStream As Stream
        Dim streamReader As StreamReader

        affiName = ""
        uuidComputer = GetComputerUuid()
        ' With no machine UUID, nothing is sent and the trial code box stays empty; btnTry_Click
        ' then repeats why.
        If uuidComputer = "" Then
            TAD.mf.TadShowMsg(My.Resources.TadStrings.msgFail2GetUUID, My.Resources.TadStrings.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
            msgGetTCfail = My.Resources.TadStrings.msgFail2GetUUID
            Return
        Else
            uuidComputer = ModifyUuid(uuidComputer)
        End If
        affiName = TAD.mf.GetAffiName()

        Dim requestString As String = TAD.mf.urlHome & "/interaction_nic/GenerateSn4Trial2.asp?Requester=NumberInCircle"
        requestString &= "&Email=" & email
        requestString &= "&SnType=" & snType
        requestString &= "&UUID15=" & uuidComputer
        requestString &= "&Affi=" & affiName
        Dim request As WebRequest = WebRequest.Create(requestString)
        Try
            ' The request gets one second to obtain a response, while reading the body may take up
            ' to ten. Setting Proxy to Nothing makes the request bypass any system proxy.
            request.Timeout = 1000
            request.Proxy = Nothing
            response = request.GetResponse()
            responseStream = response.GetResponseStream()
            responseStream.ReadTimeout = 10000
            streamReader = New StreamReader(responseStream)
            msg = streamReader.ReadToEnd()
            streamReader.Close()
            responseStream.Close()
            response.Close()

            If CheckTCformat(msg) Then
                txtTC.Text = msg
            Else
                msgGetTCfail = msg
            End If

            ' The counter is reset only after a reply was read, whatever it said, so later calls
            ' again get the full five attempts.
            numTries4GetTC = 5
        Catch ex As System.Exception
            ' Trace from 5: the first failure leaves 4 and retries, and the fifth failure leaves 0
            ' and shows the error instead, so the server is tried five times. Each retry is a
            ' nested call on the UI thread with a half-second sleep.
            numTries4GetTC = numTries4GetTC - 1
            Threading.Thread.Sleep(500)
            If numTries4GetTC > 0 Then
                GetTCandPostUUID(email, snType)
            Else
                ShowMsg4GetTCexception()
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Asks the purchase endpoint to generate a registration code for the given e-mail, type,
    ''' affiliate and period. The literal reply "TAD" means success, and any other reply is shown as
    ''' it stands. Failures retry by calling this method again while numTries4GenerateRC stays above
    ''' zero.
    ''' </summary>
    Private Sub GenerateRCandSend(ByVal email As String, ByVal snType As String, ByVal affiID As String, ByVal period As String)
        Dim requestString As String = TAD.mf.urlHome & "/interaction_nic/GenerateSn4Purch.asp?Requester=NumberInCircle"
        requestString &= "&Email=" & email
        requestString &= "&SnType=" & snType
        requestString &= "&WordTWpsF=" & "T"
        requestString &= "&AffiID=" & affiID
        requestString &= "&Period=" & period
        Dim request As WebRequest = WebRequest.Create(requestString)
        Try
            request.Timeout = 1000
            request.Proxy = Nothing
            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
            Dim responseStream As Stream = response.GetResponseStream()
            responseStream.ReadTimeout = 10000
            Dim streamReader As New StreamReader(responseStream)
            Dim msg As String = streamReader.ReadToEnd
            streamReader.Close()
            responseStream.Close()
            response.Close()

            If msg = "TAD" Then
                TAD.mf.TadShowMsg(My.Resources.TadStrings.msgGenerateRCsuccess, My.Resources.TadStrings.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
            Else
                TAD.mf.TadShowMsg(msg, My.Resources.TadStrings.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
            End If

        Catch ex As System.Exception
            numTries4GenerateRC = numTries4GenerateRC - 1
            Threading.Thread.Sleep(500)
            If numTries4GenerateRC > 0 Then
                GenerateRCandSend(email, snType, affiID, period)
            Else
                ShowMsg4GetRCexception()
            End If
        End Try

        numTries4GenerateRC = 5
    End Sub

    Private Sub AppendEmailHead2CboItems(cbo As ComboBox)
        Dim emailHead As String
        Dim emailDomain As String
        Dim comboItemText As String
        Dim comboLst As New List(Of String)

        If cbo.DroppedDown Then
            cbo.DroppedDown = False
        End If

        emailHead = GetEmailHead(cbo.Text)
        For Each emailDomain In domainNames
            comboItemText = emailHead & emailDomain
            comboLst.Add(comboItemText)
        Next

        cbo.Items.Clear()
        For Each comboItemText In comboLst
            cbo.Items.Add(comboItemText)
        Next

    End Sub

    Private Function GetEmailHead(ByVal txt As String)
        Dim atPos As Integer

        atPos = txt.IndexOf("@")
        If atPos = -1 Then
            Return txt
        End If

        Return txt.Substring(0, atPos)
    End Function

    ''' <summary>
    ''' Turns a 30-character code without hyphens into the 34-character hyphenated form
    ''' CheckRCformat expects, cutting at offsets 0, 6, 12, 18 and 24. Setting ctr.Text raises
    ''' TextChanged again; the second pass stops at the Contains("-") test, so the handler does not
    ''' loop.
    ''' </summary>
    Private Sub ModifyRC(ctr As Control)
        Dim rcLong As String
        Dim rcStr As String
        Dim rcStr1 As String
        Dim rcStr2 As String
        Dim rcStr3 As String
        Dim rcStr4 As String
        Dim rcStr5 As String

        rcLong = ctr.Text.Trim
        If rcLong.Length <> 30 OrElse rcLong.Contains("-") Then Exit Sub

        rcStr1 = rcLong.Substring(0, 6)
        rcStr2 = rcLong.Substring(6, 6)
        rcStr3 = rcLong.Substring(12, 6)
        rcStr4 = rcLong.Substring(18, 6)
        rcStr5 = rcLong.Substring(24, 6)

        rcStr = rcStr1 & "-" & rcStr2 & "-" & rcStr3 & "-" & rcStr4 & "-" & rcStr5

        ctr.Text = rcStr

    End Sub

    ''' <summary>
    ''' Shows the control's Tag as grey placeholder text when the control is empty. The Tag must
    ''' already hold a string, which SetTags4CtrlsEn or SetTags4CtrlsCh provide before InitCtrls
    ''' calls this. With an empty Tag, as for txtCoupon, the text stays empty and only the colour
    ''' changes.
    ''' </summary>
    Private Sub ShowPrompt(ctr As Control)
        If ctr.Text = "" Then
            ctr.Text = ctr.Tag.ToString()
            ctr.ForeColor = Color.FromKnownColor(KnownColor.ControlDark)
        End If

    End Sub

    ''' <summary>
    ''' Clears the placeholder only while the text still equals the Tag, so typed input is kept, and
    ''' restores WindowText. A real entry identical to the placeholder would be cleared as well.
    ''' </summary>
    Friend Sub HidePrompt(ctr As Control)
        If ctr.Text = ctr.Tag.ToString() Then
            ctr.Text = ""
            ctr.ForeColor = Color.FromKnownColor(KnownColor.WindowText)
        End If
    End Sub
    ''' <summary>
    ''' Fills both e-mail combos with the bare domain suffixes from domainNames.
    ''' </summary>
    Private Sub LoadItems4cboEmailEn()
        cboEmailRC.Items.Clear()
        cboEmailTC.Items.Clear()

        For Each domainName As String In domainNames
            cboEmailRC.Items.Add(domainName)
            cboEmailTC.Items.Add(domainName)
        Next
    End Sub

    ''' <summary>
    ''' The item order must match cboSocialNetworks_SelectedIndexChanged, picSocialNetworks_Click
    ''' and btnFollow_Click, which choose images and links by index. Setting SelectedIndex to 0
    ''' after Clear changes it from -1, which raises SelectedIndexChanged and loads the first image.
    ''' </summary>
    Private Sub LoadItems4cboSocialNetworks()

        cboSocialNetworks.Items.Clear()
        If MainForm.enVersion Then
            cboSocialNetworks.Items.AddRange(New Object() {"YouTube", "Blogger"})
        Else
            cboSocialNetworks.Items.AddRange(New Object() {"知乎", "抖音", "快手", "视频号"})
        End If
        cboSocialNetworks.SelectedIndex = 0
    End Sub


    ''' <summary>
    ''' The item order here defines the indexes that every Select Case on cboPeriods.SelectedIndex
    ''' relies on. The personal list has six entries (indexes 0–5), while the corporate and English
    ''' lists have three. Selecting index 0 after Clear raises SelectedIndexChanged, which refreshes
    ''' the price tooltip.
    ''' </summary>
    Private Sub LoadItems4cboPeriods()
        cboPeriods.Items.Clear()
        If MainForm.enVersion Then
            cboPeriods.Items.AddRange(New Object() {"One year, bronze VIP", _
                                                    "Two years, silver VIP", _
                                                    "Life time, gold VIP"})
            cboPeriods.SelectedIndex = 0
        Else
            If rdoPersonal.Checked Then
                cboPeriods.Items.AddRange(New Object() {"一年期", "两年期", "五年期", "永久期", "一月期", "一季期"})
            Else
                cboPeriods.Items.AddRange(New Object() {"一年期", "两年期", "五年期"})
            End If
            cboPeriods.SelectedIndex = 0
        End If
    End Sub

    Private Sub LoadItems4cboEmailCh()
        cboEmailRC.Items.Clear()
        cboEmailTC.Items.Clear()

        For Each domainName As String In domainNames
            cboEmailRC.Items.Add(domainName)
            cboEmailTC.Items.Add(domainName)
        Next
    End Sub


    ''' <summary>
    ''' Tags hold the placeholder text that ShowPrompt and HidePrompt use. The coupon box gets an
    ''' empty Tag, so it never shows visible placeholder text.
    ''' </summary>
    Private Sub SetTags4CtrlsEn()
        cboEmailRC.Tag = "Please enter your email"
        cboEmailTC.Tag = "Please enter your email"
        txtRC.Tag = "Please enter the purchased registration code"
        txtTC.Tag = "Please enter the free trial code"
        txtCoupon.Tag = ""
    End Sub

    Private Sub SetTags4CtrlsCh()
        cboEmailRC.Tag = "请输入邮箱"
        cboEmailTC.Tag = "请输入邮箱"
        txtRC.Tag = "请输入注册码"
        txtTC.Tag = "请输入试用码"
        txtCoupon.Tag = ""
    End Sub

    ''' <summary>
    ''' The price tooltip is built from the period list and user count already in place, so this
    ''' runs after the lists are loaded.
    ''' </summary>
    Private Sub SetTooltip4Ctrls()
        ToolTip1.SetToolTip(rdoPersonal, My.Resources.TadStrings.ttt4RdoPersonal)
        ToolTip1.SetToolTip(rdoCorporate, My.Resources.TadStrings.ttt4RdoCorporate)
        ToolTip1.SetToolTip(nudUserCnt, My.Resources.TadStrings.tttUserCnt)
        ToolTip1.SetToolTip(nudNdays, My.Resources.TadStrings.tttNdays)
        If MainForm.enVersion Then
            UpdateTooltip4TotalPriceEn()
        Else
            UpdateTooltip4TotalPrice()
        End If
    End Sub

    ''' <summary>
    ''' Configures controls for the language. The English build hides the coupon, user-count,
    ''' personal/corporate and day-count controls. The Chinese build resizes btnGetRC by
    ''' TAD.mf.scaleDpi, checks the personal option, which reloads the period list through
    ''' rdoPersonal_CheckedChanged when the value changes, and loads the saved or a new code into
    ''' txtRC. Placeholders are applied after these texts are set, so a loaded code is not replaced.
    ''' </summary>
    Private Sub InitCtrls()
        If MainForm.enVersion Then
            LoadItems4cboPeriods()
            LoadItems4cboSocialNetworks()
            SetTags4CtrlsEn()
            pnlCoupon.Visible = False
            cboEmailRC.Visible = False
            Label4.Visible = False
            nudUserCnt.Visible = False
            rdoPersonal.Visible = False
            rdoCorporate.Visible = False
            picMyCommerce.Visible = True
            btnFollow.Visible = True
            btnRegenRC.Visible = False
            lblNdays.Visible = False
            nudNdays.Visible = False
            btnGetRC.Image = Nothing
            btnGetRC.TextAlign = ContentAlignment.MiddleCenter
        Else
            chkCoupon.Visible = False
            ' Design coordinates are multiplied by TAD.mf.scaleDpi. With a factor of 2, the button
            ' is placed at (514, 84) and sized 298 by 176.
            btnGetRC.Location = New Point(TAD.mf.scaleDpi * 257, TAD.mf.scaleDpi * 42)
            btnGetRC.Size = New Drawing.Size(TAD.mf.scaleDpi * 149, TAD.mf.scaleDpi * 88)
            LoadItems4cboPeriods()
            LoadItems4cboSocialNetworks()
            SetTags4CtrlsCh()
            pnlCoupon.Visible = False
            cboEmailRC.Visible = False
            txtCoupon.Visible = False
            rdoPersonal.Checked = True
            ' Assigning the text raises txtRC_TextChanged, so a saved code without hyphens is
            ' reformatted by ModifyRC.
            txtRC.Text = GetRC()
        End If

        pnlTC.BringToFront()
        pnlTC.Visible = True
        pnlRC.Visible = False
        ' When the form is opened for registering during a trial, only the registration panel is
        ' usable. Checking rdoReg raises rdoReg_CheckedChanged, which swaps the panels shown just
        ' above.
        If TAD.mf.registeringWhileTry Then
            rdoReg.Checked = True
            rdoTry.Enabled = False
        End If

        ShowPrompt(txtRC)
        ShowPrompt(cboEmailTC)
        ShowPrompt(cboEmailRC)
        ShowPrompt(txtCoupon)
        SetTooltip4Ctrls()
    End Sub

    ''' <summary>
    ''' Chooses the suffix list for e-mail suggestions: the English list starts with international
    ''' providers, the Chinese list with regional ones.
    ''' </summary>
    Private Sub InitVars()
        If MainForm.enVersion Then
            domainNames = New String() {"@gmail.com", _
                                        "@hotmail.com", _
                                        "@foxmail.com", _
                                        "@outlook.com", _
                                        "@msn.com", _
                                        "@yahoo.com", _
                                        "@sohu.com", _
                                        "@sina.cn", _
                                        "@sina.com", _
                                        "@tom.com", _
                                        "@live.com", _
                                        "@live.cn"}
        Else
            domainNames = New String() {"@qq.com", _
                                        "@163.com", _
                                        "@126.com", _
                                        "@139.com", _
                                        "@188.com", _
                                        "@sina.cn", _
                                        "@sina.com", _
                                        "@yahoo.com", _
                                        "@sohu.com", _
                                        "@gmail.com", _
                                        "@hotmail.com", _
                                        "@foxmail.com", _
                                        "@outlook.com", _
                                        "@msn.com", _
                                        "@aliyun.com", _
                                        "@tom.com", _
                                        "@live.com", _
                                        "@live.cn"}
        End If

    End Sub
    ''' <summary>
    ''' InitVars runs before InitCtrls, and both run before the form appears, so domainNames is
    ''' filled before any e-mail drop-down can open.
    ''' </summary>
    Private Sub RegistrationTrialForm_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.CenterToScreen()
        Me.Icon = My.Resources.Resources.CircledNumber
        InitVars()
        Me.BackColor = Color.FromArgb(TAD.mf.FormColor)
        InitCtrls()

    End Sub

    ''' <summary>
    ''' Retry budgets shared by the recursive request methods. They live as long as the form
    ''' instance, so a reset after a reply keeps later calls at five attempts.
    ''' </summary>
    Dim numTries4GetTC As Integer = 5
    Dim numTries4GenerateRC As Integer = 5
    ''' <summary>
    ''' The text that btnTry_Click shows when no trial code arrived; GetTCandPostUUID and
    ''' ShowMsg4GetTCexception write it.
    ''' </summary>
    Dim msgGetTCfail As String


    ''' <summary>
    ''' Saves each e-mail to the MRU file on close only when it passes CheckEmailFormat, so
    ''' placeholder text and partial entries are not stored.
    ''' </summary>
    Private Sub RegistrationTrialForm_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Dim email As String
        Dim emailRC As String

        email = Trim(cboEmailTC.Text)
        emailRC = Trim(cboEmailRC.Text)
        With TAD.mf
            If CheckEmailFormat(email) Then .mruObj.UpdateMruXmlFileEmailTC(email)

            If CheckEmailFormat(emailRC) Then .mruObj.UpdateMruXmlFileEmailRC(emailRC)
        End With


    End Sub

    Private Sub RegistrationTrialForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        With TAD.mf
            ' When none of Registered, RegWhileTryIt or TryIt is set, End terminates the tray
            ' program; in the add-in, its ribbon stays disabled instead.
            If Not (.Registered OrElse .RegWhileTryIt OrElse .TryIt) Then
                If Not TAD.mf.created4mRibbon Then End
                If TAD.mf.created4mRibbon Then TAD.mf.ribbonUseAllowed = False
            Else
                If TAD.mf.created4mRibbon Then TAD.mf.ribbonUseAllowed = True
            End If

            ' This is not reached when End runs above, since End stops the process.
            .ActivateWdObj4()
        End With
    End Sub

    ''' <summary>
    ''' Replaces the code with a freshly generated one. HidePrompt first restores the normal colour
    ''' if the placeholder was showing.
    ''' </summary>
    Private Sub btnRegenRC_Click(sender As System.Object, e As System.EventArgs) Handles btnRegenRC.Click
        HidePrompt(txtRC)
        txtRC.Text = TAD.mf.GenerateRC()
    End Sub

    ''' <summary>
    ''' Checks the code's format, then lets TAD.mf.CheckData4Purch verify it with the type ("E" for
    ''' English, "S" otherwise), the "T" marker and the period in the MRU file's Miscellaneous
    ''' element. On success it stores the code, clears TryIt and sets either RegWhileTryIt (during a
    ''' trial) or Registered. It then persists the serial, the CalcNicId4mRc value, the time and the
    ''' flags, and closes. On failure the form stays open.
    ''' </summary>
    Private Sub btnReg_Click(sender As System.Object, e As System.EventArgs) Handles btnReg.Click
        Dim rc As String
        Dim period As String

        rc = txtRC.Text.Trim
        If Not CheckRCformat(rc) Then
            TAD.mf.TadShowMsg(My.Resources.TadStrings.msgWrongInput4RC, My.Resources.TadStrings.msgPrompt, MessageBoxButtons.OK, MessageBoxIcon.Warning, Nothing)
            Return
        End If

        With TAD.mf
            period = .mruObj.mruXElem.Element("Miscellaneous").Value
            If .CheckData4Purch(rc, IIf(MainForm.enVersion, "E", "S"), "T", period, .xmlCt) Then
                .rc = rc
                .TryIt = False
                If .registeringWhileTry Then
                    .RegWhileTryIt = True
                    If Not IsNothing(.aboutForm) Then
                        .aboutForm.lblRegStatus.Text = My.Resources.TadStrings.strStatusReged
                        ' The about form's expiry text comes from the current time. Index 0 adds
                        ' one year, index 1 adds two, index 2 shows the never-expire text, and any
                        ' other index leaves the label as it was.
                        Select Case cboPeriods.SelectedIndex
                            Case 0
                                .aboutForm.lblExpireDate.Text = DateTime.Now.AddYears(1).ToString()
                            Case 1
                                .aboutForm.lblExpireDate.Text = DateTime.Now.AddYears(2).ToString()
                            Case 2
                                .aboutForm.lblExpireDate.Text = My.Resources.TadStrings.lblTextNeverExpire
                            Case Else
                        End Select
                    End If
                    If .DecrOnlineCnt4Trial(.mruObj.mruXElem.Element("SerialNumber").Value) Then
                    End If
                Else
                    .Registered = True
                End If
                .UpdateMruXmlFileSerialNum(rc)
                .UpdateMruXmlFileNicId(TAD.mf.CalcNicId4mRc(rc))
                .UpdateMruXmlFileRegTime(DateTime.Now.ToString())
                ' The Misc "l" marker is written only for a plain registration; during a trial it
                ' is left as the trial path set it.
                If .registeringWhileTry Then
                Else
                    .UpdateMruXmlFileMisc("l")
                End If
                .UpdateMruXmlFileFnsbW("1")

                ' isCopySucceed stays False in the English build because no copy is tried, so
                ' English users get msgRegistrationSucceed. A successful clipboard copy in the
                ' Chinese build selects msgRegistrationSucceed2.
                Dim isCopySucceed As Boolean
                If Not MainForm.enVersion Then
                    Try
                        isCopySucceed = True
                        Clipboard.Clear()
                        Clipboard.SetText(rc)
                    Catch ex As Exception
                        isCopySucceed = False
                    End Try
                End If

                If isCopySucceed Then
                    TAD.mf.TadShowMsg(My.Resources.TadStrings.msgRegistrationSucceed2, My.Resources.TadStrings.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
                Else
                    TAD.mf.TadShowMsg(My.Resources.TadStrings.msgRegistrationSucceed, My.Resources.TadStrings.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
                End If


                Me.Close()
            End If
        End With

    End Sub

    ''' <summary>
    ''' If CheckData4Trial2 accepts the code, the trial starts and the form closes. Otherwise, when
    ''' CheckNicId4Tc matches, the code is refused with UpdateNicId if the data check failed or the
    ''' trial period expired, and accepted offline (TryIt True, onLine False) if neither holds. When
    ''' CheckNicId4Tc fails, the form stays open; ShowMsg4ChkData4TrialFailEndTime is shown unless
    ''' checkData4TrialFailed is set. The form closes only where TryIt becomes True.
    ''' </summary>
    Private Sub btnTry_Click(sender As System.Object, e As System.EventArgs) Handles btnTry.Click
        Dim tc As String
        Dim success As Boolean = False

        tc = Trim(txtTC.Text)
        If tc = "" Then
            ' msgGetTCfail holds the last server reply that was not a trial code, the exception
            ' text after the retries ran out, or that the machine has no UUID.
            TAD.mf.TadShowMsg(msgGetTCfail, My.Resources.TadStrings.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
            Return
        End If

        ' TAD.mf.rc is set before the checks, so it holds this code even on the paths that return
        ' without starting the trial.
        TAD.mf.rc = tc
        success = True
        With TAD.mf
            Dim period As String
            period = .mruObj.mruXElem.Element("Miscellaneous").Value
            If .CheckData4Trial2(tc, "T", period) Then
                .TryIt = True
                .UpdateMruXmlFileMisc("l")
            Else
                If .CheckNicId4Tc(tc) Then
                    If .checkData4TrialFailed Then
                        .UpdateNicId()
                        Return
                    Else
                        If .CheckTrialPeriodExpired() Then
                            .UpdateNicId()
                            Return
                        Else
                            .TryIt = True
                            .onLine = False
                        End If
                    End If
                Else
                    If .checkData4TrialFailed Then
                        Return
                    Else
                        .ShowMsg4ChkData4TrialFailEndTime()
                        Return
                    End If
                End If
            End If
            Me.Close()
        End With
    End Sub

    ''' <summary>
    ''' Opens the purchase page for the current language in the default browser.
    ''' </summary>
    Private Sub lklblPurchasedSN_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        If MainForm.enVersion Then
            Process.Start("https://www.studio.example/prod_nic/en/purchase.asp#buy_sn_tad")
        Else
            Process.Start("https://www.studio.example/prod_nic/ch/purchase.asp#buy_sn_tad")
        End If
    End Sub

    Private Sub lklblTrialSN_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        Dim url As String
        If MainForm.enVersion Then
            url = "https://www.studio.example/prod_nic/en/download.html#get_trial_sn"
        Else
            url = "https://www.studio.example/prod_nic/ch/download.html#get_trial_sn"
        End If

        Process.Start(url)
    End Sub

    ''' <summary>
    ''' Shared by the three text boxes: entering removes the placeholder, and leaving restores it
    ''' when the box is empty.
    ''' </summary>
    Private Sub txtRC_Enter(sender As System.Object, e As System.EventArgs) Handles txtRC.Enter, txtCoupon.Enter, txtTC.Enter
        Dim ctr As TextBox

        ctr = CType(sender, TextBox)
        HidePrompt(ctr)
    End Sub

    Private Sub txtRC_Leave(sender As System.Object, e As System.EventArgs) Handles txtRC.Leave, txtCoupon.Leave, txtTC.Leave
        Dim ctr As TextBox

        ctr = CType(sender, TextBox)
        ShowPrompt(ctr)
    End Sub

    ''' <summary>
    ''' Only txtRC is reformatted; the trial code box keeps its text as typed.
    ''' </summary>
    Private Sub txtRC_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtRC.TextChanged
        Dim ctr As TextBox

        ctr = CType(sender, TextBox)
        ModifyRC(ctr)
    End Sub

    Private Sub cboEmailRC_Enter(sender As System.Object, e As System.EventArgs) Handles cboEmailRC.Enter, cboEmailTC.Enter
        Dim ctr As ComboBox
        ctr = CType(sender, ComboBox)

        HidePrompt(ctr)
    End Sub

    Private Sub cboEmailRC_Leave(sender As System.Object, e As System.EventArgs) Handles cboEmailRC.Leave, cboEmailTC.Leave
        Dim ctr As ComboBox
        ctr = CType(sender, ComboBox)

        ShowPrompt(ctr)
    End Sub

    ''' <summary>
    ''' One panel is visible at a time, and BringToFront keeps the visible one above the other.
    ''' </summary>
    Private Sub rdoReg_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rdoReg.CheckedChanged
        If rdoReg.Checked Then
            pnlRC.BringToFront()
            pnlRC.Visible = True
            pnlTC.Visible = False
        Else
            pnlTC.BringToFront()
            pnlTC.Visible = True
            pnlRC.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The list is rebuilt each time it opens, so the suggestions follow the text typed so far.
    ''' </summary>
    Private Sub cboEmailTC_DropDown(sender As Object, e As System.EventArgs) Handles cboEmailTC.DropDown, cboEmailRC.DropDown
        AppendEmailHead2CboItems(CType(sender, ComboBox))
    End Sub

    ''' <summary>
    ''' Marking the wheel event handled stops the wheel from stepping through the suggestions and
    ''' replacing the typed address.
    ''' </summary>
    Private Sub cboEmailTC_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles cboEmailTC.MouseWheel, cboEmailRC.MouseWheel
        CType(e, HandledMouseEventArgs).Handled = True
    End Sub

    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        Timer1.Stop()
        Dim combo As ComboBox
        If rdoReg.Checked Then
            combo = cboEmailRC
        Else
            combo = cboEmailTC
        End If
        Dim pos = combo.Text.IndexOf("@")
        If pos <> -1 Then
            combo.Select(pos, 0)
        End If
    End Sub

    ''' <summary>
    ''' Starts the one-shot caret timer instead of moving the caret here.
    ''' </summary>
    Private Sub cboEmailTC_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cboEmailTC.SelectedIndexChanged, cboEmailRC.SelectedIndexChanged
        Timer1.Start()
    End Sub

    ''' <summary>
    ''' English build: maps the period to a day count and a product number, records the period, and
    ''' opens the cart page, adding TAD.mf.affiID in the affiliate build. Chinese build: requires a
    ''' well-formed code, a valid coupon when chkCoupon is checked, and TAD.mf.CheckSn4Purch. It
    ''' then disables btnRegenRC, saves the code and opens the payment page. Saving first means the
    ''' next GetRC returns the code that the payment carries.
    ''' </summary>
    Private Sub btnGetRC_Click(sender As System.Object, e As System.EventArgs) Handles btnGetRC.Click
        Dim userSn As String
        Dim coupon As String
        Dim period As String
        Dim commodityID As Integer

        With TAD.mf
            If MainForm.enVersion Then
                Select Case cboPeriods.SelectedIndex
                    Case 0
                        period = "365"
                        commodityID = 300864769
                    Case 1
                        period = "730"
                        commodityID = 301017048
                    Case Else
                        period = "20000"
                        commodityID = 301017049
                End Select
                .UpdateMruXmlFilePurchPeriod(period)
                If .affiVersion Then
                    Process.Start("https://order.shareit.com/cart/add?vendorid=VENDOR_ID&PRODUCT[" & commodityID.ToString & "]=1&affiliateid=" & .affiID.ToString)
                Else
                    Process.Start("https://order.shareit.com/cart/add?vendorid=VENDOR_ID&PRODUCT[" & commodityID.ToString & "]=1")
                End If

                Return
            End If
        End With

        userSn = Trim(txtRC.Text)
        coupon = Trim(txtCoupon.Text)

        If Not CheckRCformat(userSn) Then
            TAD.mf.TadShowMsg(My.Resources.TadStrings.msgWrongInput4RC, My.Resources.TadStrings.msgPrompt, MessageBoxButtons.OK, MessageBoxIcon.Warning, Nothing)
            Return
        End If

        If chkCoupon.Checked Then
            If Not CheckCouponFormat(coupon) Then
                TAD.mf.TadShowMsg(My.Resources.TadStrings.msgInvalidCouponFormat, My.Resources.TadStrings.msgPrompt, MessageBoxButtons.OK, MessageBoxIcon.Warning, Nothing)
                Return
            Else
                ' When the coupon is refused, this handler returns without a message of its own.
                If Not TAD.mf.CheckCoupon4Purch(coupon) Then
                    Return
                End If
            End If
        End If

        If Not TAD.mf.CheckSn4Purch(userSn) Then
            Return
        End If

        ' Disabling regeneration keeps the code on screen equal to the one just saved and sent
        ' with the payment.
        btnRegenRC.Enabled = False
        SaveRC()
        GetRCviaAlipay()

    End Sub

    ''' <summary>
    ''' Enter in each input presses its panel's button: trial code goes to btnTry, registration
    ''' e-mail to btnGetRC, and registration code to btnReg.
    ''' </summary>
    Private Sub txtTC_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtTC.KeyDown
        If e.KeyCode = Keys.Enter Then btnTry.PerformClick()
    End Sub

    Private Sub cboEmailRC_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles cboEmailRC.KeyDown
        If e.KeyCode = Keys.Enter Then btnGetRC.PerformClick()
    End Sub

    Private Sub txtRC_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles txtRC.KeyDown
        If e.KeyCode = Keys.Enter Then btnReg.PerformClick()
    End Sub

    Private Sub picShareBank_BuyNow_Click(sender As System.Object, e As System.EventArgs)
        Process.Start("http://www.sharebank.com.cn/soft/softbuy.php?soid=SOFTWARE_ID")
    End Sub

    ''' <summary>
    ''' The coupon box is visible only while the option is checked, and the tooltip is rebuilt to
    ''' match the selection.
    ''' </summary>
    Private Sub chkCoupon_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkCoupon.CheckedChanged
        If chkCoupon.Checked Then
            txtCoupon.Visible = True
        Else
            txtCoupon.Visible = False
        End If
        UpdateTooltip4TotalPrice()
    End Sub

    Private Sub picMyCommerce_Click(sender As System.Object, e As System.EventArgs) Handles picMyCommerce.Click
        Process.Start("https://cp.shareit.com/shareit/affiliates/signup.html?publisherid=VENDOR_ID&md5=SIGNUP_HASH")

    End Sub

    Private Sub picShareBank_Click(sender As System.Object, e As System.EventArgs)
        Process.Start("http://www.sharebank.com.cn/soft/softbuy.php?soid=SOFTWARE_ID")
    End Sub


    ''' <summary>
    ''' Keeps the price tooltip in step with the chosen period.
    ''' </summary>
    Private Sub cboPeriods_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cboPeriods.SelectedIndexChanged
        If MainForm.enVersion Then
            UpdateTooltip4TotalPriceEn()
        Else
            UpdateTooltip4TotalPrice()
        End If
    End Sub

    ''' <summary>
    ''' Owner-drawn items are centred vertically by halving the gap between row height and font
    ''' height. A 24-pixel row with a 16-pixel font starts the text 4 pixels below the row top.
    ''' </summary>
    Private Sub cboPeriods_DrawItem(sender As System.Object, e As System.Windows.Forms.DrawItemEventArgs) Handles cboPeriods.DrawItem
        e.DrawBackground()
        e.Graphics.DrawString(cboPeriods.Items(e.Index).ToString(),
                              cboPeriods.Font, Brushes.Black, e.Bounds.Left,
                              (e.Bounds.Height - cboPeriods.Font.Height) / 2 + e.Bounds.Top)
    End Sub

    Private Sub cboSocialNetworks_DrawItem(sender As System.Object, e As System.Windows.Forms.DrawItemEventArgs) Handles cboSocialNetworks.DrawItem
        e.DrawBackground()
        e.Graphics.DrawString(cboSocialNetworks.Items(e.Index).ToString(),
                              cboSocialNetworks.Font, Brushes.Black, e.Bounds.Left,
                              (e.Bounds.Height - cboSocialNetworks.Font.Height) / 2 + e.Bounds.Top)
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        If MainForm.enVersion Then
            Process.Start("https://www.studio.example/prod_nic/en/intro.html")
        Else
            Process.Start("https://www.studio.example/prod_nic/ch/intro.html")
        End If
    End Sub

    Private Sub LinkLabel2_LinkClicked(sender As System.Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        If MainForm.enVersion Then
            Process.Start("https://www.studio.example/prod_nic/en/videos/tutorials.html")
        Else
            Process.Start("https://www.studio.example/prod_nic/ch/videos/tutorials.html")
        End If
    End Sub

    ''' <summary>
    ''' Indexes 0 and 1 pick the first two images in each language. In the Chinese build, any index
    ''' other than 0–2 shows the last image.
    ''' </summary>
    Private Sub cboSocialNetworks_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cboSocialNetworks.SelectedIndexChanged
        Dim idx As Integer
        idx = cboSocialNetworks.SelectedIndex
        If MainForm.enVersion Then
            If idx = 0 Then
                picSocialNetworks.BackgroundImage = My.Resources.Resources.YouTube
            ElseIf idx = 1 Then
                picSocialNetworks.BackgroundImage = My.Resources.Resources.Blogger
            End If
        Else
            If idx = 0 Then
                picSocialNetworks.BackgroundImage = My.Resources.Resources.follow_zhihu
            ElseIf idx = 1 Then
                picSocialNetworks.BackgroundImage = My.Resources.Resources.follow_douyin
            ElseIf idx = 2 Then
                picSocialNetworks.BackgroundImage = My.Resources.Resources.follow_kuaishou
            Else
                picSocialNetworks.BackgroundImage = My.Resources.Resources.follow_shipinhao
            End If
        End If
    End Sub

    ''' <summary>
    ''' Personal buyers may license 1–5 users and see the coupon option. Corporate buyers may
    ''' license 2–100 users, and the coupon is cleared and hidden, so it is not used for their
    ''' purchases. The period list is reloaded because the personal and corporate lists differ in
    ''' length. DrawMode is Normal during the reload and set back to OwnerDrawFixed afterwards.
    ''' </summary>
    Private Sub rdoPersonal_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles rdoPersonal.CheckedChanged
        If rdoPersonal.Checked Then
            nudUserCnt.Minimum = 1
            nudUserCnt.Maximum = 5
            nudUserCnt.Value = 1
            chkCoupon.Visible = True
        Else
            nudUserCnt.Minimum = 2
            nudUserCnt.Maximum = 100
            nudUserCnt.Value = 2
            chkCoupon.Checked = False
            chkCoupon.Visible = False
        End If
        cboPeriods.DrawMode = DrawMode.Normal
        LoadItems4cboPeriods()
        cboPeriods.DrawMode = DrawMode.OwnerDrawFixed
    End Sub

    ''' <summary>
    ''' The Chinese tooltip is rebuilt because the total multiplies by this count.
    ''' </summary>
    Private Sub nudUserCnt_ValueChanged(sender As System.Object, e As System.EventArgs) Handles nudUserCnt.ValueChanged
        UpdateTooltip4TotalPrice()
    End Sub

    ''' <summary>
    ''' Only the English build opens links from here: index 0 is the video channel and index 1 the
    ''' blog.
    ''' </summary>
    Private Sub picSocialNetworks_Click(sender As System.Object, e As System.EventArgs) Handles picSocialNetworks.Click
        If Not MainForm.enVersion Then Exit Sub

        Dim idx As Integer
        idx = cboSocialNetworks.SelectedIndex
        If idx = 0 Then
            Process.Start("https://www.youtube.com/channel/CHANNEL_ID")
        ElseIf idx = 1 Then
            Process.Start("https://blog.studio.example")
        End If
    End Sub

    Private Sub btnFollow_Click(sender As System.Object, e As System.EventArgs) Handles btnFollow.Click
        If Not MainForm.enVersion Then Exit Sub

        Dim idx As Integer
        idx = cboSocialNetworks.SelectedIndex
        If idx = 0 Then
            Process.Start("https://www.youtube.com/channel/CHANNEL_ID")
        ElseIf idx = 1 Then
            Process.Start("https://blog.studio.example")
        End If
    End Sub

    ''' <summary>
    ''' The day count sets both the price and the period wording in Case Else of the period
    ''' mappings.
    ''' </summary>
    Private Sub nudNdays_ValueChanged(sender As System.Object, e As System.EventArgs) Handles nudNdays.ValueChanged
        UpdateTooltip4TotalPrice()
    End Sub

    ''' <summary>
    ''' Skipped when registering during a trial. Otherwise, when no trial code was passed to the
    ''' constructor, it requests one with the e-mail value "tad" and the type for this language. If
    ''' a code arrives, the trial starts immediately, and the code and its CalcNicId4mTc value are
    ''' written to the MRU file before the user presses anything.
    ''' </summary>
    Private Sub RegistrationTrialForm_Shown(sender As System.Object, e As System.EventArgs) Handles MyBase.Shown
        If TAD.mf.registeringWhileTry Then Return

        Dim tc As String
        tc = Trim(txtTC.Text)
        If tc = "" Then
            Dim snType As String
            If MainForm.enVersion Then
                snType = "E"
            Else
                snType = "S"
            End If
            GetTCandPostUUID("tad", snType)
            tc = Trim(txtTC.Text)
            If tc = "" Then Return

            With TAD.mf
                .TryIt = True
                .rc = tc
                .UpdateMruXmlFileSerialNum(tc)
                .UpdateMruXmlFileNicId(.CalcNicId4mTc(tc))
                .UpdateMruXmlFileMisc("l")
                .UpdateMruXmlFileFnsbW("1")
            End With
        End If
    End Sub
End Class
