Imports System.IO

Public Class RegistryGenTests
    ''' <summary>
    ''' GenRegFile is non-public, so it is found by name as a shared method and invoked with the
    ''' tool folder and the manifest path as its two arguments, in that order.
    ''' </summary>
    Private Shared Function CallGenRegFile(curDir As String, vstoPath As String) As Object
        Dim m = GetType(RegistryGen.ModuleMain).GetMethod("GenRegFile", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Return m.Invoke(Nothing, {curDir, vstoPath})
    End Function

    <Fact>
    Public Sub WritesBothAddinKeysPointingAtTheManifestInUtf16()
        ' The root's name mixes Chinese characters with a fresh GUID, so every path in the test is
        ' non-ASCII and each run gets a folder of its own.
        Dim root = Path.Combine(Path.GetTempPath(), "安装" + Guid.NewGuid().ToString("N"))
        Dim toolDir = Directory.CreateDirectory(Path.Combine(root, "RegistryGen")).FullName
        Dim vsto = Path.Combine(Directory.CreateDirectory(Path.Combine(root, "WordRibbon")).FullName, "WordAddin_NIC.vsto")
        File.WriteAllText(vsto, "<manifest/>")
        CallGenRegFile(toolDir, vsto)
        Dim bytes = File.ReadAllBytes(Path.Combine(toolDir, "WordAddin_NIC.reg"))
        ' FF FE is the UTF-16 little-endian byte order mark, which is why Encoding.Unicode decodes
        ' the rest.
        Assert.Equal("FF-FE", BitConverter.ToString(bytes, 0, 2))
        Dim reg = Text.Encoding.Unicode.GetString(bytes)
        Dim manifest = """Manifest""=""file:///" + vsto.Replace("\", "/") + """"
        Assert.Contains("[HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Office\Word\Addins\WordAddin_NIC]", reg)
        Assert.Contains("[HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\Microsoft\Office\Word\Addins\WordAddin_NIC]", reg)
        ' Splitting on a string and subtracting one counts how often it occurs, so two means one
        ' Manifest line under each of the two keys.
        Assert.Equal(2, reg.Split({manifest}, StringSplitOptions.None).Length - 1)
        Assert.Equal(2, reg.Split({"""LoadBehavior""=dword:00000003"}, StringSplitOptions.None).Length - 1)
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub MissingManifestNamesTheFileAndWritesNothing()
        ' Main looks for the manifest in a WordRibbon folder beside the startup folder, and the
        ' second message must name that path.
        Dim expected = Path.Combine(Directory.GetParent(Application.StartupPath).FullName, "WordRibbon", "WordAddin_NIC.vsto")
        ' Two OK answers are queued for the two messages Main shows when the manifest is absent.
        Using answerer As New DialogAnswerer(DialogResult.OK, DialogResult.OK)
            RegistryGen.ModuleMain.Main()
            Assert.Equal(2, answerer.Texts.Count)
            Assert.Contains(expected, answerer.Texts(1))
        End Using
        Assert.False(File.Exists(Path.Combine(Application.StartupPath, "WordAddin_NIC.reg")))
    End Sub

    <Fact>
    Public Sub CancelWritesNothing()
        ' Cancelling the first message ends Main after one message, before any file is written.
        Using answerer As New DialogAnswerer(DialogResult.Cancel)
            RegistryGen.ModuleMain.Main()
            Assert.Equal(1, answerer.Texts.Count)
        End Using
        Assert.False(File.Exists(Path.Combine(Application.StartupPath, "WordAddin_NIC.reg")))
    End Sub
End Class
