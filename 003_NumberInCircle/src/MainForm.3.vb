Imports System.Net  'HttpWebRequest,HttpWebResponse
Imports System.IO   'StreamReader
Imports System.Text.RegularExpressions  'Regex
Imports System.Threading  'Thread
Imports TAD 'AffiNameCh

Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sends a GET to the trial expiry endpoint under urlHome and returns the raw response body.
    ''' The serial number is joined onto the query as given, so it must already be valid URL text.
    ''' Any exception returns "", so a caller cannot tell a failed request from an empty reply.
    ''' </summary>
    Private Function CalcExpireDate4Trial(serialNum As String) As String
        Dim urlText As String
        urlText = urlHome & "/interaction_nic/CheckExpireDate4Trial.asp?Requester=NumberInCircle"
        urlText &= "&SerialNumber=" & serialNum
        Dim webReq As WebRequest
        webReq = WebRequest.Create(urlText)
        Try
            ' Timeout (1000 ms) limits the wait for GetResponse. The 10000 ms ReadTimeout set
            ' below limits reading the body. A Nothing proxy sends the request straight to the
            ' host and skips any system proxy.
            webReq.Timeout = 1000
            webReq.Proxy = Nothing
            Dim webResp As HttpWebResponse
            webResp = DirectCast(webReq.GetResponse(), HttpWebResponse)
            Dim answerStream As System.IO.Stream
            answerStream = webResp.GetResponseStream()
            answerStream.ReadTimeout = 10000
            Dim answerReader As StreamReader
            answerReader = New StreamReader(answerStream)
            Dim answer As String
            answer = answerReader.ReadToEnd()
            ' Closing the reader, then the stream, then the response frees the connection for the
            ' next request.
            answerReader.Close()
            answerStream.Close()
            webResp.Close()
            Return answer
        Catch ex As Exception
            '<System.Net.WebException>: Unable to connect to the remote server
            Return ""
        End Try
    End Function

    'Same prototype with CalcExpireDate4Trial()
    Private Function CalcExpireDate4Purch(serialNum As String) As String
        ' Works like CalcExpireDate4Trial, but queries the purchase expiry endpoint.
        Dim urlText As String
        urlText = urlHome & "/interaction_nic/CheckExpireDate4Purch.asp?Requester=NumberInCircle"
        urlText &= "&SerialNumber=" & serialNum
        Dim webReq As WebRequest
        webReq = WebRequest.Create(urlText)
        Try
            webReq.Timeout = 1000
            webReq.Proxy = Nothing
            Dim webResp As HttpWebResponse
            webResp = DirectCast(webReq.GetResponse(), HttpWebResponse)
            Dim answerStream As System.IO.Stream
            answerStream = webResp.GetResponseStream()
            answerStream.ReadTimeout = 10000
            Dim answerReader As StreamReader
            answerReader = New StreamReader(answerStream)
            Dim answer As String
            answer = answerReader.ReadToEnd()
            answerReader.Close()
            answerStream.Close()
            webResp.Close()
            Return answer
        Catch ex As Exception
            '<System.Net.WebException>: Unable to connect to the remote server
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Sends the serial, its type and three further values with CheckPrize=true. The reply is a
    ''' status code, which may carry a number after a '+'. Only code "4" returns True. Every other
    ''' code, including unknown text, sets checkData4PurchFailed, shows the matching message and
    ''' returns False. A network error also returns False, but it leaves the flag unset, shows
    ''' nothing and is not retried.
    ''' </summary>
    Friend Function CheckData4Purch2(serialNum As String, snType As String,
            wordTwpsF As String, misc As String, xmlCt As String) As Boolean
        Dim urlText As String
        urlText = urlHome & "/interaction_nic/CheckWebData4Purch2.asp?Requester=NumberInCircle"
        urlText &= "&SerialNumber=" & serialNum
        urlText &= "&SnType=" & snType
        urlText &= "&WordTWpsF=" & wordTwpsF
        urlText &= "&Misc=" & misc
        urlText &= "&XmlCt=" & xmlCt
        urlText &= "&CheckPrize=true"
        Dim webReq As WebRequest
        webReq = WebRequest.Create(urlText)
        Dim webResp As HttpWebResponse
        Dim answerStream As System.IO.Stream
        Dim answerReader As StreamReader
        Dim answer As String
        Try
            webReq.Timeout = 1000
            webReq.Proxy = Nothing
            webResp = DirectCast(webReq.GetResponse(), HttpWebResponse)
            answerStream = webResp.GetResponseStream()
            answerStream.ReadTimeout = 10000
            answerReader = New StreamReader(answerStream)
            answer = answerReader.ReadToEnd()
            answerReader.Close()
            answerStream.Close()
            webResp.Close()
            ' For example, the reply "4+3" leaves answer = "4" and sets prizeInstant = 3. A second
            ' part that is not numeric makes CInt throw. The Catch below takes that, and the
            ' method returns False without setting the flag.
            If answer.IndexOf("+") <> -1 Then
                Dim ans() As String = answer.Split("+"c)
                answer = ans(0)
                prizeInstant = CInt(ans(1))
            End If
            ' Codes "0", "1", "2", "3" and "5" each have their own failure message. Any other text
            ' gets the same message as "0".
            Select Case answer
                Case "0"
                    checkData4PurchFailed = True
                    ShowMsg4ChkData4PurchFailSN()
                    ' Exit Function in a Boolean function returns the default value False.
                    Exit Function
                Case "1"
                    checkData4PurchFailed = True
                    ShowMsg4ChkData4PurchFailOnlineCnt()
                    Exit Function
                Case "2"
                    checkData4PurchFailed = True
                    ShowMsg4ChkData4PurchFailWordTWpsF()
                    Exit Function
                Case "3"
                    checkData4PurchFailed = True
                    ShowMsg4ChkData4PurchFailEndTime()
                    Exit Function
                Case "4"
                    Return True
                Case "5"
                    checkData4PurchFailed = True
                    ShowMsg4ChkData4PurchFailNormal()
                    Exit Function
                Case Else
                    checkData4PurchFailed = True
                    ShowMsg4ChkData4PurchFailSN()
                    Exit Function
            End Select
        Catch ex As Exception
            '<System.Net.WebException>: Unable to connect to the remote server
        End Try
        ' Reached only when the Try block throws. checkData4PurchFailed keeps its value, so
        ' callers can use it to tell a server rejection from a lost connection.
        Return False
    End Function

    ''' <summary>
    ''' Reply "1" means the coupon is accepted. Any other reply shows the not-existed message and
    ''' returns False. On an exception, the method lowers the shared numTries4ChkData, pauses, and
    ''' calls itself again. Starting from 5, this gives five attempts in all: 5→4, 4→3, 3→2, 2→1,
    ''' and 1→0 shows the exception message. The recursive result is returned unchanged.
    ''' </summary>
    Friend Function CheckCoupon4Purch(coupon As String) As Boolean
        Dim urlText As String
        urlText = urlHome & "/interaction_nic/CheckCoupon4Purch.asp?Requester=NumberInCircle"
        urlText &= "&Coupon=" & coupon
        Dim webReq As WebRequest
        webReq = WebRequest.Create(urlText)
        Dim webResp As HttpWebResponse
        Dim answerStream As System.IO.Stream
        Dim answerReader As StreamReader
        Dim answer As String
        Try
            webReq.Timeout = 1000
            webReq.Proxy = Nothing
            webResp = DirectCast(webReq.GetResponse(), HttpWebResponse)
            answerStream = webResp.GetResponseStream()
            answerStream.ReadTimeout = 10000
            answerReader = New StreamReader(answerStream)
            answer = answerReader.ReadToEnd()
            answerReader.Close()
            answerStream.Close()
            webResp.Close()
            Select Case answer
                Case "1"
                    numTries4ChkData = 5
                    Return True
                Case Else
                    ShowMsg4ChkCouponNotExisted()
            End Select
        Catch ex As Exception
            '<System.Net.WebException>: Unable to connect to the remote server
            numTries4ChkData -= 1 '20141203 add
            ' This sleep blocks the calling thread for 100 ms between attempts.
            Thread.Sleep(100)
            If numTries4ChkData > 0 Then
                Return CheckCoupon4Purch(coupon)
            Else
                ShowMsg4ChkCouponException()
            End If
        End Try
        ' Every exit except the accepted path resets the counter here. CheckSn4Purch and
        ' CheckData4Purch share this counter, so each check must leave it at 5 for the next one.
        numTries4ChkData = 5
        Return False
    End Function

    ''' <summary>
    ''' Here the test is reversed. Reply "1" means the serial is already activated and gives False.
    ''' Any other reply, including an empty body, gives True. Network errors are retried on the
    ''' shared counter in the same way as CheckCoupon4Purch.
    ''' </summary>
    Friend Function CheckSn4Purch(serialNum As String) As Boolean
        Dim urlText As String
        urlText = urlHome & "/interaction_nic/CheckSn4Purch.asp?Requester=NumberInCircle"
        urlText &= "&SerialNumber=" & serialNum
        Dim webReq As WebRequest
        webReq = WebRequest.Create(urlText)
        Dim webResp As HttpWebResponse
        Dim answerStream As System.IO.Stream
        Dim answerReader As StreamReader
        Dim answer As String
        Try
            webReq.Timeout = 1000
            webReq.Proxy = Nothing
            webResp = DirectCast(webReq.GetResponse(), HttpWebResponse)
            answerStream = webResp.GetResponseStream()
            answerStream.ReadTimeout = 10000
            answerReader = New StreamReader(answerStream)
            answer = answerReader.ReadToEnd()
            answerReader.Close()
            answerStream.Close()
            webResp.Close()
            Select Case answer
                Case "1"
                    ShowMsg4ChkSnAlreadyActivated()
                Case Else
                    numTries4ChkData = 5
                    Return True
            End Select
        Catch ex As Exception
            '<System.Net.WebException>: Unable to connect to the remote server
            numTries4ChkData -= 1 '20141203 add
            Thread.Sleep(100)
            If numTries4ChkData > 0 Then
                Return CheckSn4Purch(serialNum)
            Else
                ShowMsg4ChkSnException()
            End If
        End Try
        numTries4ChkData = 5
        Return False
    End Function

    'tad5 add affiName
    Friend Function GetAffiName() As String
        ' enVersion picks which naming scheme builds the identifier.
        If enVersion Then
            Return GetAffiNameEn()
        Else
            Return GetAffiNameCh()
        End If
    End Function

    ''' <summary>20140806
    ''' The affiliate name from a text file name in the utils dir
    ''' </summary>
    ''' <returns></returns>
    Friend Function GetAffiNameCh4mUtils() As String
        ' Scans the utils folder under curDir and returns the first .txt file name, without its
        ' extension, that passes ChkPattern4AffiNameCh. For example, "AB12CD.txt" gives "AB12CD".
        ' The extension test is case-sensitive, and the file order is whatever GetFiles returns.
        ' If no file matches, the result is "". A missing folder makes GetFiles throw.
        Dim utilsDir As String = Path.Combine(curDir, "utils")
        Dim di As New DirectoryInfo(utilsDir)
        Dim affi As String
        For Each fi As FileInfo In di.GetFiles
            If fi.Extension = ".txt" Then
                affi = Path.GetFileNameWithoutExtension(fi.Name)
                If ChkPattern4AffiNameCh(affi) Then
                    Return affi
                End If
            End If
        Next
        Return ""
    End Function

    'tad5 add affiName
    Private Function GetAffiNameCh() As String
        ' Dots are removed from the version, so "2.1.3" becomes "213" and GJ gives "GJ_213". ZZ
        ' returns a name read from the utils folder, with no version added. Non-affiliate builds
        ' return the bare digits.
        Dim ver As String = GetProdVer()
        ver = ver.Replace(".", "")
        If affiVersion Then
            Select Case affiName
                Case AffiNameCh.GJ
                    Return "GJ_" & ver
                Case AffiNameCh.LX
                    Return "LX_" & ver
                Case AffiNameCh.LY
                    Return "LY_" & ver
                Case AffiNameCh.TX
                    Return "TX_" & ver
                Case AffiNameCh.ZZ
                    Return GetAffiNameCh4mUtils()
                Case Else
                    Return ver
            End Select
        Else
            Return ver
        End If
    End Function

    'tad5 add affiName
    Private Function GetAffiNameEn() As String
        ' The English names always carry a prefix. When affiVersion is off, or the affiliate is
        ' unlisted, the prefix is "EN_".
        Dim ver As String = GetProdVer()
        ver = ver.Replace(".", "")
        If affiVersion Then
            Select Case affiName
                Case AffiNameCh.DP
                    Return "DP_" & ver
                Case AffiNameCh.SP
                    Return "SP_" & ver
                Case AffiNameCh.TD
                    Return "TD_" & ver
                Case Else
                    Return "EN_" & ver
            End Select
        Else
            Return "EN_" & ver
        End If
    End Function

    Friend Function GetProdVer() As String
        Dim strVer As String = Application.ProductVersion
        strVer = strVer.Substring(0, strVer.Length - 2)
        Return strVer
    End Function

    ''' <summary>
    ''' Downloads the download page for the current language and returns the text between the first
    ''' '&gt;' after the marker "NIC_Ver" and the next '&lt;'. For example, &lt;span
    ''' id="NIC_Ver"&gt;2.1.4&lt;/span&gt; gives "2.1.4". It returns "" if the marker is absent, if
    ''' no closing '&lt;' follows (Substring then throws and the Catch runs), or if the request
    ''' fails.
    ''' </summary>
    Private Function GetNewestVersion() As String
        Dim urlText As String
        If enVersion Then
            urlText = urlHome & "/prod_nic/en/download.html"
        Else
            urlText = urlHome & "/prod_nic/ch/download.html"
        End If
        Dim webReq As WebRequest
        webReq = WebRequest.Create(urlText)
        Try
            webReq.Timeout = 1000
            webReq.Proxy = Nothing
            Dim webResp As HttpWebResponse
            webResp = DirectCast(webReq.GetResponse(), HttpWebResponse)
            Dim answerStream As System.IO.Stream
            answerStream = webResp.GetResponseStream()
            answerStream.ReadTimeout = 10000
            Dim answerReader As StreamReader
            answerReader = New StreamReader(answerStream)
            Dim answer As String
            answer = answerReader.ReadToEnd()
            Dim verPos As Integer = answer.IndexOf("NIC_Ver")
            If verPos = -1 Then
                answerReader.Close()
                webResp.Close()
                Return ""
            End If
            Dim startPos As Integer = answer.IndexOf(">", verPos) + 1
            Dim endPos As Integer = answer.IndexOf("<", startPos)
            Dim newestVersion As String = answer.Substring(startPos, endPos - startPos)
            answerReader.Close()
            answerStream.Close()
            webResp.Close()
            Return newestVersion
        Catch ex As Exception
            '<System.Net.WebException>: Unable to connect to the remote server
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Calls the same endpoint as CheckData4Purch2, but without CheckPrize and without splitting on
    ''' '+'. A reply such as "4+3" therefore falls to Case Else here. Unlike CheckData4Purch2,
    ''' network errors are retried on the shared numTries4ChkData, with 500 ms pauses. serialNum is
    ''' ByRef, but the method only reads it and passes it on to the recursive call.
    ''' </summary>
    Friend Function CheckData4Purch(ByRef serialNum As String, snType As String, wordTwpsF As String, misc As String, xmlCt As String) As Boolean
        Dim urlText As String
        urlText = urlHome & "/interaction_nic/CheckWebData4Purch2.asp?Requester=NumberInCircle"
        urlText &= "&SerialNumber=" & serialNum
        urlText &= "&SnType=" & snType
        urlText &= "&WordTWpsF=" & wordTwpsF
        urlText &= "&Misc=" & misc
        urlText &= "&XmlCt=" & xmlCt
        Dim webReq As WebRequest
        webReq = WebRequest.Create(urlText)
        Try
            webReq.Timeout = 1000
            webReq.Proxy = Nothing
            Dim webResp As HttpWebResponse
            webResp = DirectCast(webReq.GetResponse(), HttpWebResponse)
            Dim answerStream As System.IO.Stream
            answerStream = webResp.GetResponseStream()
            answerStream.ReadTimeout = 10000
            Dim answerReader As StreamReader
            answerReader = New StreamReader(answerStream)
            Dim answer As String
            answer = answerReader.ReadToEnd()
            answerReader.Close()
            answerStream.Close()
            webResp.Close()
            ' "4" is the only accepted code. It resets the retry counter before returning True.
            ' Every other code shows its message, then reaches the reset and the False below.
            Select Case answer
                Case "0"
                    ShowMsg4ChkData4PurchFailSN()
                Case "1"
                    ShowMsg4ChkData4PurchFailOnlineCnt()
                Case "2"
                    ShowMsg4ChkData4PurchFailWordTWpsF()
                Case "3"
                    ShowMsg4ChkData4PurchFailEndTime()
                Case "4"
                    numTries4ChkData = 5
                    Return True
                Case "5"
                    ShowMsg4ChkData4PurchFailNormal()
                Case Else
                    ShowMsg4ChkData4PurchFailSN()
            End Select
        Catch ex As Exception
            '<System.Net.WebException>: Unable to connect to the remote server
            numTries4ChkData -= 1 '20141203 add
            Thread.Sleep(500)
            If numTries4ChkData > 0 Then
                Return CheckData4Purch(serialNum, snType, wordTwpsF, misc, xmlCt)
            Else
                ShowMsg4ChkData4PurchException()
            End If
        End Try
        numTries4ChkData = 5
        Return False
    End Function

    ''' <summary>
    ''' Asks the server to decrement the online count for a trial serial. It returns True only when
    ''' the body is exactly "1". There is no retry, and any exception returns False.
    ''' </summary>
    Friend Function DecrOnlineCnt4Trial(serialNum As String) As Boolean
        Dim urlText As String
        urlText = urlHome & "/interaction_nic/DecrOnlineCnt4Trial.asp?Requester=NumberInCircle"
        urlText &= "&SerialNumber=" & serialNum
        Dim webReq As WebRequest
        webReq = WebRequest.Create(urlText)
        Try
            webReq.Timeout = 1000
            webReq.Proxy = Nothing
            Dim webResp As HttpWebResponse
            webResp = DirectCast(webReq.GetResponse(), HttpWebResponse)
            Dim answerStream As System.IO.Stream
            answerStream = webResp.GetResponseStream()
            answerStream.ReadTimeout = 10000
            Dim answerReader As StreamReader
            answerReader = New StreamReader(answerStream)
            Dim answer As String
            answer = answerReader.ReadToEnd()
            answerReader.Close()
            answerStream.Close()
            webResp.Close()
            Select Case answer
                Case "1"
                    Return True
                Case Else
            End Select
        Catch ex As Exception
            '<System.Net.WebException>: Unable to connect to the remote server
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Same as DecrOnlineCnt4Trial, for the purchase endpoint.
    ''' </summary>
    Private Function DecrOnlineCnt4Purch(serialNum As String) As Boolean
        Dim urlText As String
        urlText = urlHome & "/interaction_nic/DecrOnlineCnt4Purch.asp?Requester=NumberInCircle"
        urlText &= "&SerialNumber=" & serialNum
        Dim webReq As WebRequest
        webReq = WebRequest.Create(urlText)
        Try
            webReq.Timeout = 1000
            webReq.Proxy = Nothing
            Dim webResp As HttpWebResponse
            webResp = DirectCast(webReq.GetResponse(), HttpWebResponse)
            Dim answerStream As System.IO.Stream
            answerStream = webResp.GetResponseStream()
            answerStream.ReadTimeout = 10000
            Dim answerReader As StreamReader
            answerReader = New StreamReader(answerStream)
            Dim answer As String
            answer = answerReader.ReadToEnd()
            answerReader.Close()
            answerStream.Close()
            webResp.Close()
            Select Case answer
                Case "1"
                    Return True
                Case Else
            End Select
        Catch ex As Exception
            '<System.Net.WebException>: Unable to connect to the remote server
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Uses the /interaction/ path rather than /interaction_nic/. Success means the text
    ''' "ChangeHoursUsed=Success" appears anywhere in the body, matched without regard to case.
    ''' InStr returns a 1-based position, or 0 when the text is absent. A reply without it returns
    ''' False straight away, with no retry.
    ''' </summary>
    Private Function UpdateHoursUsed4Trial(serialNum As String) As Boolean
        Dim urlText As String
        urlText = urlHome & "/interaction/UpdateHoursUsed4Trial.asp?Requester=NumberInCircle"
        urlText &= "&SerialNumber=" & serialNum
        Dim webReq As WebRequest
        webReq = WebRequest.Create(urlText)
        Try
            webReq.Timeout = 1000
            webReq.Proxy = Nothing
            Dim webResp As HttpWebResponse
            webResp = DirectCast(webReq.GetResponse(), HttpWebResponse)
            Dim answerStream As System.IO.Stream
            answerStream = webResp.GetResponseStream()
            answerStream.ReadTimeout = 10000
            Dim answerReader As StreamReader
            answerReader = New StreamReader(answerStream)
            Dim answer As String
            answer = answerReader.ReadToEnd()
            ' InStr with CompareMethod.Text matches "changehoursused=success" as well.
            Dim startPos As Integer = InStr(answer, "ChangeHoursUsed=Success", CompareMethod.Text)
            answerReader.Close()
            answerStream.Close()
            webResp.Close()
            If startPos <> 0 Then
                numTried4UpdaHrsUsed = 5
                Return True
            End If
        Catch ex As Exception
            '<System.Net.WebException>: Unable to connect to the remote server
            numTried4UpdaHrsUsed -= 1 '20141203 add
            Thread.Sleep(500)
            If numTried4UpdaHrsUsed > 0 Then
                Return UpdateHoursUsed4Trial(serialNum)
            End If
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Accepts exactly six characters, each a digit or an uppercase A–Z. "AB12CD" passes, but
    ''' "ab12cd" and "AB12C" do not.
    ''' </summary>
    Private Function ChkPattern4AffiNameCh(affi As String) As Boolean
        Dim pattern As String = "^[\dA-Z]{6}$"
        Dim reg As New Regex(pattern)
        If reg.IsMatch(affi) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Five groups of six digits or uppercase letters joined by hyphens, 34 characters in all, for
    ''' example "AB12CD-EF34GH-IJ56KL-MN78OP-QR90ST".
    ''' </summary>
    Private Function ChkPattern4PurchSN(sn As String) As Boolean
        '6位
        Dim pattern As String = "^([\dA-Z]{6}-){4}[\dA-Z]{6}$"
        Dim reg As New Regex(pattern)
        If reg.IsMatch(sn) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Five groups of five characters joined by hyphens, 29 characters in all. This length keeps
    ''' trial serials from matching the purchase pattern.
    ''' </summary>
    Private Function ChkPattern4TrialSN(sn As String) As Boolean
        '5位
        Dim pattern As String = "^([\dA-Z]{5}-){4}[\dA-Z]{5}$"
        Dim reg As New Regex(pattern)
        If reg.IsMatch(sn) Then
            Return True
        End If
        Return False
    End Function

    Private Sub SetTooltip4Ctrls()
        ' The delays are in milliseconds: a tip stays up for 5 s, appears after 1 s, and takes 0.5
        ' s to move between controls. ShowAlways shows tips even when the form is not active.
        ToolTip1.AutoPopDelay = 5000
        ToolTip1.InitialDelay = 1000
        ToolTip1.ReshowDelay = 500
        ToolTip1.ShowAlways = True

        ' The menu item tooltip texts come from the resource strings, so they follow the resource
        ' language.
        tsmiCircledNum.ToolTipText = My.Resources.TadStrings.tttCircledNum
        tsmiIntroTAD.ToolTipText = My.Resources.TadStrings.tttIntroTAD
        tsmiIntroPWS.ToolTipText = My.Resources.TadStrings.tttIntroPWS
        tsmiIntroTMK.ToolTipText = My.Resources.TadStrings.tttIntroTMK
    End Sub

    ''' <summary>
    ''' The trial and purchase checks tick on their own intervals and look at TryIt, Registered and
    ''' RegWhileTryIt themselves. timerMP checks once, half an hour on, that a registered copy runs
    ''' with a purchase serial number.
    ''' </summary>
    Private Sub InitTimer()
        timerCheckData4Trial.Start()
        timerCheckData4Purch.Start()
        ' Registered is read only at this moment. A copy registered later does not start timerMP
        ' here.
        If Registered Then timerMP.Start()
    End Sub

    ''' <summary>
    ''' The add-in path starts only the timers. It skips the tooltips and menu visibility set in
    ''' InitCtrls.
    ''' </summary>
    Private Sub InitCtrls4Addin()
        InitTimer()
    End Sub

    Private Sub InitCtrls()
        InitTimer()
        SetTooltip4Ctrls()
        tsmiCircledNum.Visible = True
    End Sub

    Private Sub InitProps()
        ' When the form is not created from the ribbon, InitPiery runs before the settings are
        ' read.
        If created4mRibbon = False Then
            InitPiery()
        End If
        Dim xeProp As XElement = mruObj.mruXElem

        ' NameOf ties each element name to its property name. Renaming a property changes the
        ' element this code looks up, so settings saved earlier would no longer be found. A
        ' missing element makes .Value throw a NullReferenceException.
        FormColor = CInt(xeProp.Element(NameOf(FormColor)).Value)
        FnIndent = CBool(xeProp.Element(NameOf(FnIndent)).Value)
        FnSepIndent = CBool(xeProp.Element(NameOf(FnSepIndent)).Value)
        NumberStyle = xeProp.Element(NameOf(NumberStyle)).Value
        NumberRule = CInt(xeProp.Element(NameOf(NumberRule)).Value)
        ' CDec and CInt parse the stored text with culture-aware conversion, so a decimal FnSBV
        ' depends on the separator it was saved with.
        FnSBV = CDec(xeProp.Element(NameOf(FnSBV)).Value)
        FnSBU = CInt(xeProp.Element(NameOf(FnSBU)).Value)
        QuickScrollDoc = CBool(xeProp.Element(NameOf(QuickScrollDoc)).Value)

        ' CircleNum is rebuilt from its own child elements. Every child listed must be present for
        ' the conversions to succeed.
        Dim xeSub As XElement = xeProp.Element("CircleNum")
        CircleNum = New ModTypeDef.CircleNum With {
            .num = CDec(xeSub.Element("num").Value),
            .superScript = CBool(xeSub.Element("superScript").Value),
            .autoIncre = CBool(xeSub.Element("autoIncre").Value),
            .noNum = CBool(xeSub.Element("noNum").Value),
            .seqField = CBool(xeSub.Element("seqField").Value),
            .seqName = xeSub.Element("seqName").Value
        }

        ' The current template ID is stored as an attribute of the ThesisTemplateSetups element.
        ' The setups themselves come from GetThesisTemplateSetups.
        xeSub = xeProp.Element(NameOf(ThesisTemplateSetups))
        CurTemplateSetupID = CInt(xeSub.Attribute(NameOf(CurTemplateSetupID)).Value)
        ThesisTemplateSetups = GetThesisTemplateSetups()

        ' This clears only the local reference. mruObj.mruXElem keeps the element.
        xeProp = Nothing
    End Sub

    ''' <summary>
    ''' Returns the value of each child of RSHeadingNames, in document order. An empty element gives
    ''' an empty list.
    ''' </summary>
    Private Function GetRSHeadingNames() As List(Of String)
        Dim list As New List(Of String)
        Dim xeSub As XElement = mruObj.mruXElem.Element("RSHeadingNames")
        For Each xe As XElement In xeSub.Elements
            list.Add(xe.Value)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Each child of PlanetWheelSetups becomes one setup. Its wheel type name comes from an
    ''' attribute, and its sizes, colours and flags come from child elements.
    ''' </summary>
    Private Function GetPlanetWheelSetups() As List(Of ModTypeDef.PlanetWheelSetup)
        Dim lsSetup As New List(Of ModTypeDef.PlanetWheelSetup)
        Dim oneSetup As ModTypeDef.PlanetWheelSetup
        Dim xeSetups As XElement = mruObj.mruXElem.Element("PlanetWheelSetups")
        Dim xeSub As XElement, xeSubsub As XElement
        For Each xe As XElement In xeSetups.Elements
            oneSetup = New ModTypeDef.PlanetWheelSetup
            oneSetup.wheelTypeName = xe.Attribute("WheelTypeName").Value
            oneSetup.planetSize = CInt(xe.Element("PlanetSize").Value)
            oneSetup.planetOrient = CInt(xe.Element("PlanetOrient").Value)
            oneSetup.orbitSize = CInt(xe.Element("OrbitSize").Value)
            oneSetup.planetColor = CInt(xe.Element("PlanetColor").Value)
            oneSetup.orbitColor = CInt(xe.Element("OrbitColor").Value)
            oneSetup.showLetter = CBool(xe.Element("ShowLetter").Value)
            oneSetup.showOrbit = CBool(xe.Element("ShowOrbit").Value)

            ' Each SCkeysList Item becomes a three-string array of command name, shortcut keys and
            ' repeat value, kept in that order.
            oneSetup.listSCkeys = New List(Of String())
            xeSub = xe.Element("SCkeysList")
            For Each xeSubsub In xeSub.Elements("Item")
                oneSetup.listSCkeys.Add({
                                        xeSubsub.Element("CommandName").Value,
                                        xeSubsub.Element("CommandSCkeys").Value,
                                        xeSubsub.Element("CommandSCrepeat").Value
                                        })
            Next
            lsSetup.Add(oneSetup)
        Next
        Return lsSetup
    End Function

End Class
