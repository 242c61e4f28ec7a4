''' <summary>
''' Asks the user to confirm, then looks for WordAddin_NIC.vsto in a WordRibbon folder next to the
''' program's own folder. If the file exists, it writes a .reg file into the program's folder that
''' registers that manifest as a Word add-in. Main does the checks and shows every outcome in a
''' message box. GenRegFile only writes, so a write failure reaches Main as an exception. The user
''' must import the .reg file by hand.
''' </summary>
Module ModuleMain
    <STAThread>
    Sub Main()
        If MessageBox.Show("生成补充 NIC 注册表信息的 .reg 文件？", "带圈编号 确认", MessageBoxButtons.OKCancel, MessageBoxIcon.Information) = DialogResult.Cancel Then
            Return
        End If
        Dim curDir = Application.StartupPath
        ' For example, a startup path of C:\NIC\RegistryGen gives C:\NIC, so the manifest is
        ' expected at C:\NIC\WordRibbon\WordAddin_NIC.vsto.
        Dim parentDir = IO.Directory.GetParent(curDir).FullName
        Dim vstoPath As String = IO.Path.Combine(parentDir, "WordRibbon", "WordAddin_NIC.vsto")
        If Not IO.File.Exists(vstoPath) Then
            MessageBox.Show(".reg 文件生成失败！未找到如下文件：" + vbCrLf + vbCrLf + vstoPath, "带圈编号 异常", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            GenRegFile(curDir, vstoPath)
        Catch ex As Exception
            ' Any exception gets the same advice about write permission on the output folder.
            MessageBox.Show(ex.Message + vbCrLf + vbCrLf + "请设置以下目录的写入权限：" + vbCrLf + curDir, "带圈编号 异常", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End Try
        MessageBox.Show(".reg 文件生成成功！" + vbCrLf + vbCrLf + "请双击该文件并确定，以补充 NIC 注册表信息！", "带圈编号 信息", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub GenRegFile(ByVal curDir As String, ByVal vstoPath As String)
        Dim regPath As String = IO.Path.Combine(curDir, "WordAddin_NIC.reg")
        ' False overwrites any earlier .reg file. Version 5.00 files are UTF-16, so a path with
        ' Chinese folder names reaches the registry intact.
        Using streamWriter As New IO.StreamWriter(regPath, False, System.Text.Encoding.Unicode)
            streamWriter.WriteLine("Windows Registry Editor Version 5.00")
            streamWriter.WriteLine()
            streamWriter.WriteLine("[HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Office\Word\Addins\WordAddin_NIC]")
            streamWriter.WriteLine("""Description""=""WordAddin_NIC""")
            streamWriter.WriteLine("""FriendlyName""=""WordAddin_NIC""")
            streamWriter.WriteLine("""LoadBehavior""=dword:00000003")
            streamWriter.WriteLine("""Manifest""=""file:///" + vstoPath.Replace("\", "/") + """")
            streamWriter.WriteLine()
            ' The same values go under WOW6432Node, the registry view that 32-bit programs read on
            ' 64-bit Windows.
            streamWriter.WriteLine("[HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Microsoft\Office\Word\Addins\WordAddin_NIC]")
            streamWriter.WriteLine("""Description""=""WordAddin_NIC""")
            streamWriter.WriteLine("""FriendlyName""=""WordAddin_NIC""")
            streamWriter.WriteLine("""LoadBehavior""=dword:00000003")
            streamWriter.WriteLine("""Manifest""=""file:///" + vstoPath.Replace("\", "/") + """")
            streamWriter.WriteLine()
        End Using
    End Sub
End Module
