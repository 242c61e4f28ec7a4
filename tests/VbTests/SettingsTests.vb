Imports Tad = NumberInCircle.My.Resources.TadStrings

' The settings file and the rules the licence gate rests on.
Public Class SettingsTests
    <Fact>
    Public Sub MruWritesTheFileEncryptedReadsItBackAndANewVersionTakesItOver()
        Dim root = Path.Combine(Path.GetTempPath(), "nic" + Guid.NewGuid().ToString("N"))
        Dim earlier = Path.Combine(Directory.CreateDirectory(Path.Combine(root, "2.2.7.0")).FullName, "mru_nic.xdat")
        Call New Mru(earlier, 10).UpdateMruXmlFileEmailTC("user@example.cn")
        Assert.DoesNotContain("<", File.ReadAllText(earlier))
        Assert.Equal("user@example.cn", New Mru(earlier, 10).mruXElem.Element("EmailTC").Value)
        ' A newer version's first start, in a folder beside the earlier one, carries its settings over.
        Dim newer = Path.Combine(Directory.CreateDirectory(Path.Combine(root, "2.2.8.0")).FullName, "mru_nic.xdat")
        Assert.Equal("user@example.cn", New Mru(newer, 10).mruXElem.Element("EmailTC").Value)
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub AFreshFileTakesTheRecentFilesAndEverySettingAndANewVersionKeepsThem()
        Dim e As New Engine()
        Dim mru = e.Form.mruObj
        Using menu As New ToolStripMenuItem()
            For i = 1 To 10
                menu.DropDownItems.Add(New ToolStripMenuItem() With {.Enabled = False})
            Next
            mru.AddMenuItems("a.png", menu)
        End Using
        e.Call("UpdateMru")
        mru.UpdateMruXmlFileFigureSize(New PictureSize With {.height = 2D, .width = 3D}, True, False, True)
        mru.UpdateMruXmlFileParaClear(New ParaClear With {.punc = 4})
        ' A newer version's first start, beside this one, carries over the single recent file as well.
        Dim newer = New Mru(Path.Combine(Directory.CreateDirectory(Path.Combine(e.MruDir, "..", "2.2.9.0")).FullName, "mru_nic.xdat"), 10)
        Assert.Equal("a.png", newer.mruQue.Single().Name)
        Assert.Equal("3", newer.mruXElem.Element("PicSize").Element("width").Value)
        Assert.Equal("4", newer.mruXElem.Element("ParaClear").Element("punc").Value)
        ' A user's own template setup takes the caption it is given.
        Dim own As New TemplateSetup
        mru.InitSetupVars4UserTS(own, "mine")
        Assert.Equal("mine", own.caption)
    End Sub

    <Fact>
    Public Sub SerialPatternsTellPurchaseCodesFromTrialCodes()
        Dim e As New Engine()
        Dim purch = Function(sn As String) CBool(e.Call("ChkPattern4PurchSN", sn))
        Dim trial = Function(sn As String) CBool(e.Call("ChkPattern4TrialSN", sn))
        ' The code the registration dialog offers to buy has the purchase pattern.
        Dim rc = e.Form.GenerateRC()
        Assert.True(purch(rc))
        Assert.False(trial(rc))
        Assert.True(trial("ABCDE-12345-FGHIJ-67890-KLMNO"))
        Assert.False(purch("ABCDE-12345-FGHIJ-67890-KLMNO"))
        Assert.False(purch("abcdef-123456-ghijkl-789012-mnopqr"))
        Assert.False(trial(""))
    End Sub

    <Fact>
    Public Sub WrongFormatSerialIsRefusedBeforeAnyServerCheck()
        Dim e As New Engine()
        Using reg As New RegistrationTrialForm(), a As New DialogAnswerer()
            reg.txtRC.Text = "ABCDEF-123456"
            GetType(RegistrationTrialForm).GetMethod("btnReg_Click", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(reg, {reg.btnReg, EventArgs.Empty})
            Assert.Equal(Tad.msgPrompt + ": " + Tad.msgWrongInput4RC, Assert.Single(a.Texts))
        End Using
        Assert.False(e.Form.Registered)
    End Sub

    <Fact>
    Public Sub EmptyTrialCodeRepeatsWhyNoneCameAndAMadeUpOneIsRefusedOffline()
        Dim e As New Engine()
        Using reg As New RegistrationTrialForm(), a As New DialogAnswerer()
            For Each handler In {"RegistrationTrialForm_Shown", "btnTry_Click", "btnTry_Click"}
                GetType(RegistrationTrialForm).GetMethod(handler, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(reg, {reg, EventArgs.Empty})
                reg.txtTC.Text = If(handler = "btnTry_Click", "WRONG", "")
            Next
            ' With the server out of reach, the code's own offline check refuses a code it never gave.
            Assert.Equal({Tad.msgInfo + ": " + Tad.msgFail2GetUUID, Tad.msgInfo + ": " + Tad.msgFail2GetUUID, Tad.msgInfoWord + ": " + Tad.msg4ChkData4TrialFailEndTime}, a.Texts)
        End Using
        Assert.False(e.Form.TryIt)
    End Sub
End Class
