// The Word add-in, driven through Connect the way Word drives it.
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using Microsoft.Win32;
using WordAddin_NIC;
using Xunit;
using Word = Microsoft.Office.Interop.Word;

namespace AddinTests
{
    /// <summary>
    /// Each test loads a fresh Connect into its own Word document and unloads it at the end; tests
    /// run one at a time, since they share Application.OpenForms, the registry key below and the
    /// settings folder.
    /// </summary>
    public class AddinJobTests
    {
        /// <summary>
        /// The current user's registry key for the add-in; A4 deletes and rewrites its AddinUrl
        /// value and puts back whatever value it found.
        /// </summary>
        const string AddinKey = @"Software\Microsoft\Office\Word\Addins\WordAddin_NIC.Connect";

        [Fact]
        public void A1_LoadGivesRibbonAndBuildsMainFormWithTheWord()
        {
            Word.Application app = AddinHost.NewWord("正文");
            Connect c = new Connect();
            Array custom = new object[0];
            // OnConnection is called directly instead of through AddinHost.Load, so GetCustomUI
            // and Ribbon_Load are checked without OnStartupComplete having run.
            c.OnConnection(app, Extensibility.ext_ConnectMode.ext_cm_Startup, c, ref custom);
            XDocument ui = XDocument.Parse(c.GetCustomUI("Microsoft.Word.Document"));
            c.Ribbon_Load(new Ribbon());

            // Every ribbon XML attribute whose name starts with "on" or "get" names a callback,
            // and typeof(Connect).GetMethod(name) finds only public methods, so each callback must
            // be a public method of Connect.
            var attrs = ui.Descendants().SelectMany(e => e.Attributes()).Where(a => a.Name.LocalName.StartsWith("on") || a.Name.LocalName.StartsWith("get"));
            Assert.All(attrs, a => Assert.NotNull(typeof(Connect).GetMethod(a.Value)));
            var ids = ui.Descendants().Select(e => (string)e.Attribute("id")).ToList();
            // The id set of the XML is the superset, so each listed id must appear in the ribbon;
            // extra ids in the XML, or elements without an id (null), do not fail the test.
            Assert.Subset(ids.ToHashSet(), ("sbTAD sbTAD__btn rbStartAddin rbSetup rbVideo rbDoc rbReg rbAbout rbTAD rbInsertCircledNum rbInsertFootNote rbInsertEndNote " +
                "rbSortCircledNumFN rbSortCircledNumEN rbSortSeqNum grpMainFuncs grpMainFuncs__btn rbToggleFieldCodes rbNoteDel rbNoteJump mnuSelected rbIntroTAD rbIntroPWS rbIntroTMK").Split(' ').ToHashSet());
            // The add-in's MainForm, kept in the field mf, must hold the same Word.Application
            // that was passed to OnConnection.
            Assert.Same(app, AddinHost.Field(AddinHost.Field(c, "mf"), "wdObj"));
            foreach (XElement e in ui.Descendants().Where(e => e.Attribute("getImage") != null))
                Assert.NotNull(c.RibbonControl_GetImage(new Ctl((string)e.Attribute("id"))));
            foreach (XElement e in ui.Descendants().Where(e => e.Attribute("getSupertip") != null))
                Assert.NotEmpty(c.RibbonControl_GetSupertip(new Ctl((string)e.Attribute("id"))));
            // With no licence, the start button shows while the insert commands stay disabled.
            Assert.True(c.RibbonControl_GetVisible(new Ctl("rbStartAddin")));
            Assert.False(c.RibbonControl_GetEnabled(new Ctl("rbInsertCircledNum")));
            AddinHost.Unload(c);
        }

        [Fact]
        public void A2_StartAddinShowsTheLicenceGateAndEnablesNothingUnlicensed()
        {
            Ribbon ribbon = new Ribbon();
            // AddinHost.Load runs the full startup order: OnConnection, GetCustomUI,
            // OnStartupComplete, Ribbon_Load.
            Connect c = AddinHost.Load(AddinHost.NewWord("正文"), ribbon);
            var seen = AddinHost.Answer(() => c.RibbonButton_OnAction(new Ctl("rbStartAddin")));
            Assert.Contains(seen, s => s.StartsWith("RegistrationTrialForm"));
            Assert.False(c.RibbonControl_GetEnabled(new Ctl("rbInsertFootNote")));
            Assert.True(c.RibbonControl_GetVisible(new Ctl("rbStartAddin")));
            Assert.Empty(ribbon.Invalidated);
            AddinHost.Unload(c);
        }

        // Each control's first visible effect of the MainForm call or link it reaches (a msg… name
        // stands for NumberInCircle's string); the caret is in the main text, or in the text of the
        // document's one footnote. Mono cannot hand a web address to a browser: a link ends in the
        // add-in's own error message.
        [Theory]
        [InlineData("sbTAD__btn", false, "RegistrationTrialForm")]
        [InlineData("rbSetup", false, "CircledNumberForm")]
        [InlineData("rbReg", false, "RegistrationTrialForm")]
        [InlineData("rbAbout", false, "AboutForm")]
        [InlineData("rbVideo", false, "MessageBoxForm: 异常")]
        [InlineData("rbIntroTAD", false, "MessageBoxForm: 异常")]
        [InlineData("rbIntroPWS", false, "MessageBoxForm: 异常")]
        [InlineData("rbIntroTMK", false, "MessageBoxForm: 异常")]
        [InlineData("rbInsertCircledNum", false, "[pic")]
        [InlineData("rbInsertFootNote", false, "fn:2")]
        [InlineData("rbInsertEndNote", false, "en:1")]
        [InlineData("rbSortCircledNumFN", false, "msgFunctionActiveAfterRegistered")]
        [InlineData("rbSortCircledNumEN", false, "msgFunctionActiveAfterRegistered")]
        [InlineData("rbSortSeqNum", false, "msgFunctionActiveAfterRegistered")]
        [InlineData("grpMainFuncs__btn", false, "open:CircledNumOptionsForm")]
        [InlineData("rbToggleFieldCodes", false, "codes:True")]
        [InlineData("rbNoteDel", true, "fn:0")]
        [InlineData("rbNoteJump", true, "sel:wdMainTextStory")]
        public void A3_ControlReachesItsCall(string id, bool caretInNote, string expected)
        {
            // "\r" is Word's paragraph mark, so the document has two paragraphs.
            Word.Application app = AddinHost.NewWord("第一段正文。\rSecond paragraph here.");
            Word.Document doc = app.ActiveDocument;
            // The one footnote sits at character 3 of the first paragraph, so the document starts
            // with fn:1; the rbInsertFootNote case expects fn:2, and the rbNoteDel case, with the
            // caret in the note, expects fn:0.
            Word.Footnote note = doc.Footnotes.Add(doc.Range(3, 3), null, "脚注");
            (caretInNote ? note.Range : doc.Range(0, 0)).Select();
            Connect c = AddinHost.Load(app, new Ribbon());

            var seen = AddinHost.Answer(() => c.RibbonButton_OnAction(new Ctl(id)));
            // MainForm is left out because the add-in builds it itself on load; only the other
            // forms that are still visible count as the control's effect.
            var open = Application.OpenForms.Cast<Form>().Where(f => f.Visible && !(f is NumberInCircle.MainForm)).ToList();
            // Every observable effect goes into one string, so a case only has to name a
            // substring, for example "codes:True" when rbToggleFieldCodes turned on field codes in
            // the active window.
            string got = string.Join(" || ", seen) + " | open:" + string.Join(",", open.Select(f => f.GetType().Name)) +
                " | fn:" + doc.Footnotes.Count + " en:" + doc.Endnotes.Count + " | sel:" + app.Selection.Range.StoryType +
                " | codes:" + app.ActiveWindow.View.ShowFieldCodes + " | " + doc.Dump();
            // OpenForms is shared by the whole process, so forms left open here would show up in
            // the open list of the next test.
            open.ForEach(f => f.Close());
            AddinHost.Unload(c);
            // An expected value starting with "msg" is a resource name, so the text that the
            // add-in would show is looked up in TadStrings before searching.
            Assert.Contains(expected.StartsWith("msg") ? NumberInCircle.My.Resources.TadStrings.ResourceManager.GetString(expected) : expected, got);
        }

        [Fact]
        public void A4_TadStartsNumberInCircleFromAddinUrlFolderElseSaysWhy()
        {
            string dir = Path.Combine(AddinHost.Home, "nic");
            Directory.CreateDirectory(dir);
            object url = Registry.GetValue(@"HKEY_CURRENT_USER\" + AddinKey, "AddinUrl", null);
            // With the key gone there is no AddinUrl, and the first rbTAD press must report
            // msgTadAlreadyUnhooked.
            Registry.CurrentUser.DeleteSubKeyTree(AddinKey, false);
            Connect c = AddinHost.Load(AddinHost.NewWord("正文"), new Ribbon());
            Ctl tad = new Ctl("rbTAD");

            Assert.Contains(AddinStrings.msgTadAlreadyUnhooked, string.Join("", AddinHost.Answer(() => c.RibbonButton_OnAction(tad))));
            using (RegistryKey k = Registry.CurrentUser.CreateSubKey(AddinKey))
                k.SetValue("AddinUrl", "file:///" + dir + "/WordRibbon/WordAddin_NIC.vsto");
            // The URL now points at dir/WordRibbon, but dir has no NumberInCircle.exe yet, so
            // starting it fails with msgTadFailed2Start.
            Assert.Contains(AddinStrings.msgTadFailed2Start, string.Join("", AddinHost.Answer(() => c.RibbonButton_OnAction(tad))));
            // A program that notes how it was started, in the place of NumberInCircle.exe.
            string args = Path.Combine(dir, "args.txt");
            // The script is placed in dir, one folder above the WordRibbon folder in the URL,
            // which is where the test expects the add-in to look.
            File.WriteAllText(Path.Combine(dir, "NumberInCircle.exe"), "#!/bin/sh\necho \"$@\" > '" + args + "'\n");
            System.Diagnostics.Process.Start("chmod", "+x " + Path.Combine(dir, "NumberInCircle.exe")).WaitForExit();
            // A successful start opens no dialog at all.
            Assert.Empty(AddinHost.Answer(() => c.RibbonButton_OnAction(tad)));
            // The process starts on its own, so the test polls for the script's output, up to 50 ×
            // 100 ms = 5 s.
            for (int i = 0; i < 50 && !File.Exists(args); i++) Thread.Sleep(100);
            Assert.Equal("AddinWord", File.ReadAllText(args).Trim());

            string help = string.Join("", AddinHost.Answer(() => c.RibbonButton_OnAction(new Ctl("rbDoc"))));
            Assert.Contains(AddinStrings.msgHelpDocNotFound, help);
            // The help path the add-in reports uses backslashes, so dir is converted to that form
            // before comparing.
            Assert.Contains(dir.Replace('/', '\\') + "\\NIC_Help.pdf", help);
            AddinHost.Unload(c);
            Registry.CurrentUser.DeleteSubKeyTree(AddinKey, false);
            if (url != null) Registry.SetValue(@"HKEY_CURRENT_USER\" + AddinKey, "AddinUrl", url);
        }

        [Fact]
        public void A5_DisconnectSavesTheSettings()
        {
            Connect c = AddinHost.Load(AddinHost.NewWord("正文"), new Ribbon());
            // On Mono, ApplicationData follows XDG_CONFIG_HOME, which AddinHost's static
            // constructor points into the tests' folder, so this file is the tests' own copy.
            string mru = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "QuateVia", "NumberInCircle", "2.2.8.0", "mru_nic.xdat");
            // Loading alone already writes the file; it is deleted so that the next check shows
            // that OnDisconnection writes it again.
            Assert.True(File.Exists(mru));
            File.Delete(mru);
            AddinHost.Unload(c);
            Assert.True(File.Exists(mru));
        }
    }
}
