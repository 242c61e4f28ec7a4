Imports Tad = NumberInCircle.My.Resources.TadStrings

' The tray menu's items, clicked on a MainForm made by the ribbon constructor; the
' licence state is left as the gate left it (nothing granted).
Public Class TrayTests
    ' Runs act on the test's thread once a modal form of type T is up, before anything answers it.
    Private Shared Sub WhenShown(Of T As Form)(act As Action(Of T))
        Dim timer As New Timer With {.Interval = 10}
        AddHandler timer.Tick, Sub()
                                   Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                   If f Is Nothing OrElse Not f.Modal Then Return
                                   timer.Dispose()
                                   act(f)
                               End Sub
        timer.Start()
    End Sub

    ' Reads the settings file from a copy, so that a writer is never kept out of it.
    Private Shared Function Saved(file As String, element As String, value As String) As Boolean
        Dim copy = Path.GetTempFileName()
        Try
            Using src As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), dst = IO.File.Create(copy)
                src.CopyTo(dst)
            End Using
            Return New Mru(copy, 10).mruXElem.Descendants(element).First().Value = value
        Catch ex As Exception
            Return False
        Finally
            IO.File.Delete(copy)
        End Try
    End Function

    <Fact>
    Public Sub AboutShowsItsFormOneAtATime()
        Dim f = New Engine().Form
        Dim texts As List(Of String) = Nothing
        WhenShown(Of AboutForm)(Sub(about)
                                    Using a As New DialogAnswerer()
                                        f.tsmiAbout.PerformClick()
                                        texts = a.Texts
                                    End Using
                                End Sub)
        f.tsmiAbout.PerformClick()
        Assert.Contains(": " + Tad.msgAboutFormAlreadyOpened, String.Join(vbLf, texts))
        Assert.Null(f.aboutForm)
    End Sub

    <Fact>
    Public Sub RegisterOpensTheDialogWhoseServerCheckEndsInTheExceptionMessage()
        Dim f = New Engine().Form
        Dim texts As List(Of String) = Nothing
        WhenShown(Of RegistrationTrialForm)(
            Sub(reg)
                ' Closed unlicensed, the dialog ends the program (End in its FormClosed handler),
                ' which would end the test run: that handler is taken off first.
                RemoveHandler reg.FormClosed, CType([Delegate].CreateDelegate(GetType(FormClosedEventHandler), reg, "RegistrationTrialForm_FormClosed"), FormClosedEventHandler)
                Using a As New DialogAnswerer()
                    reg.btnReg.PerformClick()
                    texts = a.Texts
                End Using
            End Sub)
        f.tsmiReg.PerformClick()
        Assert.Contains(": " + Tad.msg4ChkData4PurchException, String.Join(vbLf, texts))
        Assert.False(f.Registered OrElse f.RegWhileTryIt)
        Assert.Null(f.regTryForm)
    End Sub

    <Fact>
    Public Sub CheckUpdateSaysNewestWhenThePageIsOutOfReachAndIsOffForTheUnlicensed()
        Dim f = New Engine().Form
        Using a As New DialogAnswerer()
            f.tsmiCheckUpdate.PerformClick()
            Assert.EndsWith(": " + Tad.msgVersionAlreadyNewest, Assert.Single(a.Texts))
        End Using
        f.cmsNotifyIcon.Show(0, 0)
        f.tsmiUpdate.ShowDropDown()
        Assert.False(f.tsmiCheckUpdate.Enabled)
        Assert.Equal(Tad.msgFunctionActiveAfterRegistered, f.tsmiCheckUpdate.ToolTipText)
        f.cmsNotifyIcon.Close()
    End Sub

    <Fact>
    Public Sub SwitchWord2WpsSaysSoSavesItAndRelabelsTheItem()
        Dim e As New Engine()
        Using a As New DialogAnswerer()
            e.Form.tsmiSwitchWord2Wps2.PerformClick()
            Assert.EndsWith(": 成功切换到 WPS版", Assert.Single(a.Texts))
        End Using
        Assert.Equal("切换到 Word版", e.Form.tsmiSwitchWord2Wps2.Text)
        Assert.True(Saved(Path.Combine(e.MruDir, "mru_nic.xdat"), "WpsVersion", "True"))
    End Sub

    <Fact>
    Public Sub AddinHookItemsReportAnInstallerThatCannotStart()
        Dim f = New Engine().Form
        Using a As New DialogAnswerer()
            f.tsmiAddInWordRibbon.PerformClick()
            f.tsmiAddinWpsRibbon.PerformClick()
            Assert.Equal(2, a.Texts.Count)
            Assert.All(a.Texts, Sub(t) Assert.StartsWith(Tad.msgPrompt + ": ", t))
        End Using
    End Sub

    <Fact>
    Public Sub HelpItemsShowTheManualOrSayItIsMissingAndOpenPagesOrShowTheError()
        Dim f = New Engine().Form
        Using a As New DialogAnswerer()
            f.tsmiUserMannual.PerformClick()
            Assert.Contains(Tad.msgFailed2FineHelpDoc, Assert.Single(a.Texts))
            a.Texts.Clear()
            For Each link In {f.tsmiVideos, f.tsmiIntroTAD, f.tsmiIntroPWS, f.tsmiIntroTMK}
                link.PerformClick()
            Next
            ' Where no browser can be started, each link shows the error it caught.
            Assert.All(a.Texts, Sub(t) Assert.Contains("异常: ", t))
        End Using
    End Sub

    ' The item looks for a running editor first (Marshal.GetActiveObject, which cannot look one up on Mono);
    ' the menu keeps it off while an insertion panel is open.
    <Fact>
    Public Sub CircledNumItemIsOffWhileTheInsertionPanelIsOpenAndSaysWhenNoEditorIsFound()
        Dim f = New Engine("abc").Form
        f.AddinCircledNumIns()
        f.cmsNotifyIcon.Show(0, 0)
        Assert.False(f.tsmiCircledNum.Enabled)
        Assert.StartsWith(Tad.msgCircledNumInsFormAlreadyOpened, f.tsmiCircledNum.ToolTipText)
        f.cmsNotifyIcon.Close()
        f.cniForm.Close()
        f.cmsNotifyIcon.Show(0, 0)
        Assert.True(f.tsmiCircledNum.Enabled)
        Using a As New DialogAnswerer()
            f.tsmiCircledNum.PerformClick()
            Assert.EndsWith(": " + Tad.msgDrawerNotWorkProperly, Assert.Single(a.Texts))
        End Using
        f.cmsNotifyIcon.Close()
    End Sub

    <Fact>
    Public Sub ExitSavesTheSettingsThatTheNextStartReadsBack()
        Dim e As New Engine()
        e.Form.CircleNum.num = 7
        e.Form.FormColor = Drawing.Color.Red.ToArgb()
        Assert.NotEqual(IntPtr.Zero, e.Form.Handle)
        e.Form.tsmiExit1.PerformClick()
        Assert.True(e.Form.IsDisposed)
        ' UpdateMru writes on a thread of its own.
        Assert.True(Threading.SpinWait.SpinUntil(Function() Saved(Path.Combine(e.MruDir, "mru_nic.xdat"), "num", "7"), 5000))
        Dim nextStart As New MainForm(AppDomain.CurrentDomain.BaseDirectory, e.MruDir, False, e.App, Nothing)
        Assert.Equal(7D, nextStart.CircleNum.num)
        Assert.Equal(Drawing.Color.Red.ToArgb(), nextStart.FormColor)
    End Sub
End Class
