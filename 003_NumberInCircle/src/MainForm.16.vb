' Supplies MainForm's user messages, its single-instance guard, menu helpers, the drawer toggle
' and the add-in entry points that run document commands in Word or WPS. Most commands call
' AddinPreTad (or the NoUndo variant) first, run the operation and finish with AddinPostTad, then
' report through TadShowMsg with a title that wpsVersion picks. Shared fields carry state between
' calls: CircleNum and cnoForm hold the next circled number, prgsForm and cnsForm hold short-lived
' forms that DisposeFormAndEmptySpace later clears, and delRng4CircledNum is raised only during a
' sort. CreateAppMutex must run before DisposeAppMutex, because the latter uses the appMutex it
' assigns.
Imports System.Threading
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Partial Public Class MainForm
    Inherits Form

#Region "变量定义"
#End Region

#Region "其它函数或过程"
    '这两个过程的分别在于当绕行尾注号在正文中的位置由靠前变为靠后时，是改旧号多还是改新号多。

    '开放式模块化设计：属性

    Friend Sub ShowMsg4ChkData4TrialFailEndTime()
        ' Every message helper picks its title the same way: wpsVersion chooses the WPS or the
        ' Word variant of one resource string. IIf evaluates both candidates before choosing, and
        ' both are plain resource lookups. The title comes from the Info, Exception or Prompt
        ' family, depending on the helper.
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        TadShowMsg(My.Resources.TadStrings.msg4ChkData4TrialFailEndTime, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    Friend Sub ShowMsg4ChkData4PurchException()
        ' Me.Activate brings this form to the front before the message. Only the purchase, coupon
        ' and SN exception helpers do this; the other helpers show their message without
        ' activating the form.
        Me.Activate()
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        '这一句中的参数提示字符会配到OK按钮上。
        TadShowMsg(My.Resources.TadStrings.msg4ChkData4PurchException, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    Friend Sub ShowMsg4ChkChargedException()
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        '这一句中的参数提示字符会配到OK按钮上。
        TadShowMsg(My.Resources.TadStrings.msg4ChkChargedException, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    Friend Sub ShowMsg4PieryDectected()
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        '这一句中的参数提示字符会配到OK按钮上。
        TadShowMsg(My.Resources.TadStrings.msg4PieryDectected, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    Friend Sub ShowMsg4ChkCouponNotExisted()
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        '这一句中的参数提示字符会配到OK按钮上。
        TadShowMsg(My.Resources.TadStrings.msgChkCouponNotExisted, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    Friend Sub ShowMsg4ChkSnAlreadyActivated()
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        '这一句中的参数提示字符会配到OK按钮上。
        TadShowMsg(My.Resources.TadStrings.msg4ChkSnAlreadyActivated, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    Friend Sub ShowMsg4ChkCouponException()
        Me.Activate()
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        '这一句中的参数提示字符会配到OK按钮上。
        TadShowMsg(My.Resources.TadStrings.msg4ChkCouponException, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    Friend Sub ShowMsg4ChkSnException()
        Me.Activate()
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        '这一句中的参数提示字符会配到OK按钮上。
        TadShowMsg(My.Resources.TadStrings.msg4ChkSnException, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    Friend Sub ShowMsg4ChkData4PurchFailSN()
        ' This helper shows the same resource text as ShowMsg4ChkData4PurchFailNormal, so the two
        ' cases look identical to the user.
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        '这一句中的参数提示字符会配到OK按钮上。
        TadShowMsg(My.Resources.TadStrings.msg4ChkData4PurchFailNormal, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    Friend Sub ShowMsg4ChkData4PurchFailOnlineCnt()
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        '这一句中的参数提示字符会配到OK按钮上。
        TadShowMsg(My.Resources.TadStrings.msg4ChkData4PurchFailOnlineCnt, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    Friend Sub ShowMsg4ChkData4PurchFailWordTWpsF()
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        '这一句中的参数提示字符会配到OK按钮上。
        TadShowMsg(My.Resources.TadStrings.msg4ChkData4PurchFailWordTWpsF, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    Friend Sub ShowMsg4ChkData4PurchFailEndTime()
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        '这一句中的参数提示字符会配到OK按钮上。
        TadShowMsg(My.Resources.TadStrings.msg4ChkData4PurchFailEndTime & vbCrLf & My.Resources.TadStrings.msg4ChkData4PurchFailEndTime2, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    Friend Sub ShowMsg4ChkData4PurchFailNormal()
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        '这一句中的参数提示字符会配到OK按钮上。
        TadShowMsg(My.Resources.TadStrings.msg4ChkData4PurchFailNormal, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    Friend Sub ShowMsg4ChkData4TrialException()
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        TadShowMsg(My.Resources.TadStrings.msg4ChkData4TrialException, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    Friend Sub ShowMsg4ChkData4TrialFailSN()
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        TadShowMsg(My.Resources.TadStrings.msg4ChkData4TrialFailSN, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    Friend Sub ShowMsg4ChkData4TrialFailOnlineCnt()
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        TadShowMsg(My.Resources.TadStrings.msg4ChkData4TrialFailOnlineCnt, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    ''' <summary>
    ''' No running Word (or WPS) with an open document was found.
    ''' </summary>
    Friend Sub ShowMsgDrawerNotWorkProperly()
        ' This helper uses the Prompt title family rather than Info or Exception, as
        ' ShowMsgDocNotEditable does.
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgPromptWPS, My.Resources.TadStrings.msgPromptWord)
        TadShowMsg(My.Resources.TadStrings.msgDrawerNotWorkProperly, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    Friend Sub ShowMsgDocNotEditable()
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgPromptWPS, My.Resources.TadStrings.msgPromptWord)
        TadShowMsg(My.Resources.TadStrings.msgDocNotEditable, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    ''' <summary>
    ''' The running editor's object does not have the interface the program uses; exMsg is the
    ''' cast's own message.
    ''' </summary>
    Friend Sub ShowMsgInterfaceCaseException(ByVal exMsg As String)
        Dim msgTitle As Object = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        ' The resource text comes first and exMsg follows on its own line; an empty exMsg leaves
        ' only a trailing line break.
        TadShowMsg(My.Resources.TadStrings.msgInterfaceCaseException & vbCrLf & exMsg, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
    End Sub
    ''' <summary>
    ''' frm is ByRef, so the caller's own variable, such as prgsForm or cnsForm, becomes Nothing. A
    ''' second call with the same variable then finds Nothing and does nothing, instead of disposing
    ''' the form twice.
    ''' </summary>
    Friend Sub DisposeFormAndEmptySpace(ByRef frm As Form)
        If Not IsNothing(frm) Then 'IsNothing安全一些，避免重复调用Dispose出错。
            frm.Dispose()
            frm = Nothing
        End If
    End Sub
    Private Sub DisposeAppMutex()
        ' This needs CreateAppMutex to have assigned appMutex first; otherwise appMutex is Nothing
        ' and this call throws.
        appMutex.Dispose()
    End Sub
    Private Sub CreateAppMutex()
        Dim MutexName As String = "NumberInCircle"
        ' The fixed name makes every instance in the same session open the same named mutex.
        ' Because initiallyOwned is False, ownership comes only from the zero-timeout WaitOne
        ' below, which returns True at once when this instance gets the mutex and False when
        ' another instance holds it.
        appMutex = New Mutex(False, MutexName) 'VB.NET下File菜单->Project Properties->Application
        'Tabs->Assembly Information->Assembly Title can't support Chinese!! so have to use MutexName
        If Not appMutex.WaitOne(0, False) Then
            ' In the second instance, enVersion picks an English or a Chinese message, and End
            ' then stops the process at once, so nothing after CreateAppMutex runs there.
            If enVersion Then
                TadShowMsg("The program is already running!", "NumberInCircle Info", MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
            Else
                TadShowMsg("程序已经运行！", My.Resources.TadStrings.msgInfo, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
            End If
            End
        End If
    End Sub
    Private Sub DisableDropDownItems(ByVal tsmiParent As ToolStripMenuItem)
        Dim tsmiChild As ToolStripMenuItem
        ' Only direct dropdown items are changed, never deeper levels. The loop stops at the first
        ' item that is not a ToolStripMenuItem, because the cast throws InvalidCastException. For
        ' example, with the items [A, separator, B], only A is disabled.
        For Each tsdChild As ToolStripItem In tsmiParent.DropDownItems
            Try
                tsmiChild = tsdChild
            Catch ex As InvalidCastException
                '球面、柱面等均会进入到下一级，但它们都只是单选按钮，实际需在此排除掉
                Exit Sub
            End Try
            tsmiChild.Enabled = False
        Next
    End Sub
    Private Sub EnableDropDownItems(ByVal tsmiParent As ToolStripMenuItem)
        Dim tsmiChild As ToolStripMenuItem
        ' This mirrors DisableDropDownItems and has the same early exit at the first non-menu
        ' item.
        For Each tsdChild As ToolStripItem In tsmiParent.DropDownItems
            Try
                tsmiChild = tsdChild
            Catch ex As InvalidCastException
                '球面、柱面等均会进入到下一级，但它们都只是单选按钮，实际需在此排除掉
                Exit Sub
            End Try
            tsmiChild.Enabled = True
        Next
    End Sub
    Private Function GetMultiFigLayoutSelInfo() As TAD.MultiFigLayoutSelInfo
        ' The selection is classified for multi-figure layout. Two or more inline shapes give
        ' InlineShapes2toInfinity; no inline shapes and two or more floating shapes give
        ' ShapeRanges2toInfinity; every other case gives InvalidSel.
        Dim wdSel As Selection = wdObj.Selection
        Dim InlineShapesCount As Integer = wdSel.InlineShapes.Count
        If InlineShapesCount > 0 Then '框内型图形
            ' Exactly one inline shape falls through to InvalidSel. ShapeRange is checked only
            ' when the inline count is zero.
            If InlineShapesCount > 1 Then
                '选中的InlineShape（中间无空洞）大于1，则操作对象为InlineShapes
                Return TAD.MultiFigLayoutSelInfo.InlineShapes2toInfinity
            End If
        Else '浮动型图形
            If wdSel.ShapeRange.Count > 1 Then
                Return TAD.MultiFigLayoutSelInfo.ShapeRanges2toInfinity
            End If
        End If
        Return TAD.MultiFigLayoutSelInfo.InvalidSel
    End Function


    Private Sub DrawerOpenCloseSwitch()
        ' bDrawerOpen sets the direction of the toggle. Opening needs
        ' DrawerOpenPrepared(ArrFontNames, True) to return True; otherwise the drawer stays
        ' closed.
        If bDrawerOpen Then
            CloseDrawer()
        Else
            OleMessageFilter.Register() '向Word繁忙返回调用失败等
            Dim bPrepared As Boolean = DrawerOpenPrepared(ArrFontNames, True)
            ' Revoke runs before the result is checked, so the filter is removed whether
            ' preparation succeeded or not, and OpenDrawer runs without the filter.
            OleMessageFilter.Revoke() '别把抽屉程序搞成很卡
            If bPrepared Then
                OpenDrawer()
            End If
        End If
    End Sub
    Private Sub DrawerHide()
        Me.Visible = False
    End Sub
    Private Sub DrawerShow()
    End Sub

    ''' <summary>
    ''' The result is the angle of the vector (-x, -y), measured from the positive x axis toward
    ''' positive y, in the range 0 to 2π. For x = -1, y = -1 it gives Atan(1) = π/4; for x = 1, y =
    ''' 1 it gives π + π/4 = 5π/4; for x = -1, y = 1 it gives 2π - π/4 = 7π/4.
    ''' </summary>
    Private Function GetCursorOrientAngle(ByVal x As Integer, ByVal y As Integer) As Single
        ' x = 0 is handled first, so y / x is never evaluated with a zero divisor. In that case y
        ' > 0 gives 3π/2, and y <= 0, the origin included, gives π/2.
        If x = 0 Then
            If y > 0 Then
                GetCursorOrientAngle = 1.5 * Math.PI
            Else
                GetCursorOrientAngle = 0.5 * Math.PI
            End If
            Exit Function
        End If
        If x < 0 Then
            If y <= 0 Then
                GetCursorOrientAngle = Math.Atan(y / x)
            Else
                GetCursorOrientAngle = 2 * Math.PI + Math.Atan(y / x)
            End If
        Else
            ' For x > 0 the arctangent lies between -π/2 and π/2, so adding π puts the result
            ' between π/2 and 3π/2.
            GetCursorOrientAngle = Math.PI + Math.Atan(y / x)
        End If
    End Function
    Private Sub MinimizePrgsForm()
        ' prgsForm must not be Nothing here; a progress form that is already minimized is left as
        ' it is.
        If Not prgsForm.WindowState = FormWindowState.Minimized Then
            prgsForm.WindowState = FormWindowState.Minimized
            Exit Sub
        End If
    End Sub

    Friend Sub EditRefs()
        ' EditRefs and EditRefsNoNew only set bEditRefsNoNew, to False and True respectively;
        ' neither starts any editing itself.
        bEditRefsNoNew = False
    End Sub
    Friend Sub EditRefsNoNew()
        bEditRefsNoNew = True
    End Sub

#End Region

#Region "添加项的Click事件处理函数"
    Private Sub ClearAndCheckMenuItem(ByVal sender As Object)
        ' The sender behaves like a radio item within its parent dropdown. sender must be a
        ' ToolStripMenuItem whose OwnerItem is also a ToolStripMenuItem; otherwise the implicit
        ' casts throw.
        Dim tsmiChild As ToolStripMenuItem = sender
        Dim tsmiParent As ToolStripMenuItem = tsmiChild.OwnerItem
        ' Clicking an item that is already checked changes nothing, so after every call the sender
        ' is checked and a click cannot uncheck it.
        If Not tsmiChild.Checked Then
            Dim tsmiGrandson As ToolStripMenuItem
            For Each tsdGrandson As ToolStripItem In tsmiParent.DropDownItems
                Try
                    tsmiGrandson = tsdGrandson
                Catch ex As System.InvalidCastException
                    ' Separators and other non-menu items fail the cast and are skipped here,
                    ' unlike in DisableDropDownItems, which stops at them.
                    Continue For
                End Try
                tsmiGrandson.Checked = False
            Next
            tsmiChild.Checked = True
        End If
    End Sub
    Private Sub ClickTsmiDropDownOwner(ByVal sender As Object)
        Dim tsmiParent As ToolStripMenuItem = sender
        Dim tsmiChild As ToolStripMenuItem

        ' The current choice of a radio-style submenu is run again. The first child that is both
        ' checked and enabled gets PerformClick, which raises its Click handler, and the loop
        ' ends; with no such child nothing happens.
        For Each tsdChild As ToolStripItem In tsmiParent.DropDownItems
            Try
                tsmiChild = tsdChild
                If tsmiChild.Checked AndAlso tsmiChild.Enabled Then
                    ' PerformClick sits inside the Try, so an InvalidCastException raised by the
                    ' child's own handler is also caught, and the search goes on with the next
                    ' item.
                    tsmiChild.PerformClick()
                    Exit Sub
                End If
            Catch ex As System.InvalidCastException
                Continue For
            End Try
        Next
    End Sub

    Public Sub AddinNoteDel() '删除一组尾注正文或脚注正文中的"圆号"切分片对应的文字
        Dim msgTitle As Object = IIf(TAD.mf.wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        ' AddinPreTad is called before the Try, so an exception it throws leaves this method and
        ' AddinPostTad is skipped. After that, exactly one AddinPostTad call follows: False once
        ' NoteDel returns, True once it throws.
        AddinPreTad("NIC_DeleteNote")
        Try
            Call NoteDel()
            AddinPostTad(False)
        Catch ex As Exception
            TadShowMsg(ex.Message, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            AddinPostTad(True) '强行出错
        End Try
    End Sub

    Public Sub AddinNoteJump()
        ' The NoUndo pair wraps the jump without a Try, so an exception from NoteJump reaches the
        ' caller and AddinPostTadNoUndo is skipped. AddinToggleFieldCodes follows the same
        ' pattern.
        Call AddinPreTadNoUndo()
        Call NoteJump()
        Call AddinPostTadNoUndo(False)
    End Sub

    Public Sub AddinToggleFieldCodes() '切换域代码显示
        Call AddinPreTadNoUndo()
        Call ToggleFieldCodes()
        Call AddinPostTadNoUndo(False)
    End Sub

    Public Sub AddinInsertEndNote()
        Dim msgTitle As Object = IIf(TAD.mf.wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        AddinPreTad("NIC_InsertEndNote")
        Try
            With CircleNum
                ' CircleNum.num is the number to insert. With autoIncre on, num goes up by one
                ' after a successful insert and stops at 999: 998 becomes 999, and 999 stays 999,
                ' so later inserts keep using 999. If the insert throws, num is not advanced.
                Call InsertEndNoteCircledNum(.num)
                If .autoIncre AndAlso .num < 999 Then
                    .num += 1
                    ' cnoForm may be absent. When it exists, its nudNumber is kept equal to num,
                    ' converted into a Decimal through its string form.
                    If Not IsNothing(cnoForm) Then
                        cnoForm.nudNumber.Value = Decimal.Parse(.num.ToString)
                    End If
                End If
            End With
            AddinPostTad(False)
        Catch ex As Exception
            TadShowMsg(ex.Message, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            AddinPostTad(True) '强行出错
        End Try
    End Sub
    Public Sub AddinInsertFootNote()
        Dim msgTitle As Object = IIf(TAD.mf.wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        AddinPreTad("NIC_InsertFootNote")
        Try
            With CircleNum
                ' The same numbering and cap rules as in AddinInsertEndNote apply, but a footnote
                ' is inserted.
                Call InsertFootNoteCircledNum(.num)
                If .autoIncre AndAlso .num < 999 Then
                    .num += 1
                    If Not IsNothing(cnoForm) Then
                        cnoForm.nudNumber.Value = Decimal.Parse(.num.ToString)
                    End If

                End If
            End With
            AddinPostTad(False)
        Catch ex As Exception
            TadShowMsg(ex.Message, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            AddinPostTad(True) '强行出错
        End Try
    End Sub

    Public Sub AddinCircleEndnotes()
        Dim msgTitle, msgContent As String
        ' The feature is blocked only when Registered and RegWhileTryIt are both False; either
        ' flag alone lets it run.
        If Not Me.Registered AndAlso Not RegWhileTryIt Then
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
            TadShowMsg(My.Resources.TadStrings.msgFunctionActiveAfterRegistered, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
            '这一句中的参数提示字符会配到OK按钮上。
            Exit Sub
        End If

        Try
            ' AddinPreTad sits inside the Try and AddinPostTad(False) sits in Finally.
            ' AddinPostTad therefore runs after success and failure alike, always with False, and
            ' the outcome is kept in msgContent and msgTitle for the message below.
            AddinPreTad("NIC_CircleEndnotes")
            Call CircleEndnotes()
            msgContent = My.Resources.TadStrings.msgCircleEndnotesCompleted
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        Catch ex As Exception
            msgContent = ex.Message
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        Finally
            AddinPostTad(False)
        End Try
        ' A missing progress form is read as having no endnotes, and this prompt replaces whatever
        ' msgContent held, an exception's text included. Otherwise the progress form is closed and
        ' cleared before the completion or error message is shown.
        If IsNothing(prgsForm) Then
            msgContent = My.Resources.TadStrings.msgCircleEndnotesNoEndnote
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgPromptWPS, My.Resources.TadStrings.msgPromptWord)
            TadShowMsg(msgContent, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        Else
            prgsForm.Close()
            '不用Form的Dispose是因为Form的Dispose不会自动置为Nothing，Form的Dispose不像
            'Form的IsDisposed那样自动从True变False，即使想连续多次执行Dispose，第2次运行也会报错：现在产生的报错为空引用窗口。
            DisposeFormAndEmptySpace(prgsForm)

            TadShowMsg(msgContent, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        End If

    End Sub

    Public Sub AddinCircleFootnotes()
        Dim msgTitle, msgContent As String
        If Not Me.Registered AndAlso Not RegWhileTryIt Then
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
            TadShowMsg(My.Resources.TadStrings.msgFunctionActiveAfterRegistered, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
            '这一句中的参数提示字符会配到OK按钮上。
            Exit Sub
        End If

        Try
            AddinPreTad("NIC_CircleFootnotes")
            ' The flow is the same as in AddinCircleEndnotes, applied to footnotes with their own
            ' completion and no-footnote texts.
            Call CircleFootnotes()
            msgContent = My.Resources.TadStrings.msgCircleFootnotesCompleted
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        Catch ex As Exception
            msgContent = ex.Message
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        Finally
            AddinPostTad(False)
        End Try
        If IsNothing(prgsForm) Then
            msgContent = My.Resources.TadStrings.msgCircleFootnotesNoFootnote
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgPromptWPS, My.Resources.TadStrings.msgPromptWord)
            TadShowMsg(msgContent, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        Else
            prgsForm.Close()
            '不用Form的Dispose是因为Form的Dispose不会自动置为Nothing，Form的Dispose不像
            'Form的IsDisposed那样自动从True变False，即使想连续多次执行Dispose，第2次运行也会报错：现在产生的报错为空引用窗口。
            DisposeFormAndEmptySpace(prgsForm)

            TadShowMsg(msgContent, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        End If
    End Sub

    Public Sub AddinSortSeqCircledNumbers()
        Dim msgTitle, msgContent As String
        If Not Me.Registered AndAlso Not RegWhileTryIt Then
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
            TadShowMsg(My.Resources.TadStrings.msgFunctionActiveAfterRegistered, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
            '这一句中的参数提示字符会配到OK按钮上。
            Exit Sub
        End If

        Try '不能少写了End Try，否则出错：“没有找到与 Try 匹配的 End Try”。
            AddinPreTad("NIC_SortSeqCircledNumbers")
            ' delRng4CircledNum is True only while the sort runs; Finally sets it back to False
            ' whether SortSeqCircledNumbers returns or throws.
            delRng4CircledNum = True

            Call SortSeqCircledNumbers()

            msgContent = My.Resources.TadStrings.msgSortSeqCircledNumbersCompleted1
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
        Catch ex As Exception
            msgContent = ex.Message
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgExceptionWPS, My.Resources.TadStrings.msgExceptionWord)
        Finally
            delRng4CircledNum = False '为考虑有自动加环号的情况
            AddinPostTad(False)
        End Try
        ' The progress form is missing when the sort failed before showing it, e.g. with no document.
        If Not IsNothing(prgsForm) Then prgsForm.Close()
        '不用Form的Dispose是因为Form的Dispose不会自动置为Nothing，Form的Dispose不像
        'Form的IsDisposed那样自动从True变False，即使想连续多次执行Dispose，第2次运行也会报错：现在产生的报错为空引用窗口。
        DisposeFormAndEmptySpace(prgsForm)

        ' Unlike the two circle commands, this one always shows either the completion text or the
        ' exception text, whether or not a progress form existed.
        TadShowMsg(msgContent, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
    End Sub


    Public Sub AddinSortFntCircledNumbers()
        Dim msgTitle As Object
        If Not Me.Registered AndAlso Not RegWhileTryIt Then
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
            TadShowMsg(My.Resources.TadStrings.msgFunctionActiveAfterRegistered, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
            '这一句中的参数提示字符会配到OK按钮上。
            Exit Sub
        End If

        ' The dialog is built with True here and with False in AddinSortEntCircledNumbers; that
        ' argument is the only difference between the two dialogs as created here.
        cnsForm = New CircledNumSortForm(True)
        ' AddinSortFntCircledNumbersGo runs only when the dialog returns OK, while cnsForm still
        ' refers to the dialog, which is not yet disposed. Any other result skips it, and cnsForm
        ' is disposed and cleared in both cases.
        If DialogResult.OK = TadShowDialog(cnsForm, Me, True) Then AddinSortFntCircledNumbersGo()
        DisposeFormAndEmptySpace(cnsForm)
    End Sub
    Public Sub AddinSortEntCircledNumbers()
        Dim msgTitle As Object
        If Not Me.Registered AndAlso Not RegWhileTryIt Then
            msgTitle = IIf(wpsVersion, My.Resources.TadStrings.msgInfoWPS, My.Resources.TadStrings.msgInfoWord)
            TadShowMsg(My.Resources.TadStrings.msgFunctionActiveAfterRegistered, msgTitle, MessageBoxButtons.OK, MessageBoxIcon.Information, Nothing)
            '这一句中的参数提示字符会配到OK按钮上。
            Exit Sub
        End If

        ' The same gate and dialog flow as in AddinSortFntCircledNumbers apply here: False is
        ' passed to the dialog, and AddinSortEntCircledNumbersGo runs on OK.
        cnsForm = New CircledNumSortForm(False)
        If DialogResult.OK = TadShowDialog(cnsForm, Me, True) Then AddinSortEntCircledNumbersGo()
        DisposeFormAndEmptySpace(cnsForm)
    End Sub
#End Region
End Class
