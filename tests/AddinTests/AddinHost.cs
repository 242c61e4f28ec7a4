// Helpers of the add-in tests: the Word stand-in with a document, the add-in loaded into it the
// way Word loads it, and an answer to the modal dialogs the add-in opens.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Extensibility;
using WordAddin_NIC;
using Word = Microsoft.Office.Interop.Word;

[assembly: Xunit.CollectionBehavior(DisableTestParallelization = true)]

namespace AddinTests
{
    class Ribbon : Office.IRibbonUI
    {
        public readonly List<string> Invalidated = new List<string>();

        public void Invalidate() => Invalidated.Add("*");

        public void InvalidateControl(string ControlID) => Invalidated.Add(ControlID);
    }

    class Ctl : Office.IRibbonControl
    {
        public Ctl(string id) => Id = id;

        public string Id { get; }

        public object Context => null;

        public string Tag => "";
    }

    static class AddinHost
    {
        // The add-in's settings go to a folder of the tests' own, not the user's.
        public static readonly string Home = Path.Combine(Path.GetTempPath(), "addintests-" + System.Diagnostics.Process.GetCurrentProcess().Id);

        static AddinHost()
        {
            Directory.CreateDirectory(Home);
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Home, ".config"));
        }

        public static Word.Application NewWord(string text)
        {
            Word.Application app = new Word.Application();
            app.Documents.Add().Range(0, 0).InsertAfter(text);
            return app;
        }

        public static Connect Load(Word.Application app, Ribbon ribbon)
        {
            Connect c = new Connect();
            Array custom = new object[0];
            c.OnConnection(app, ext_ConnectMode.ext_cm_Startup, c, ref custom);
            c.GetCustomUI("Microsoft.Word.Document");
            c.OnStartupComplete(ref custom);
            c.Ribbon_Load(ribbon);
            return c;
        }

        public static void Unload(Connect c)
        {
            Array custom = new object[0];
            c.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
        }

        // A member the add-in or MainForm keeps to itself (a field, or a WithEvents property).
        public static object Field(object o, string name)
        {
            const BindingFlags all = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public;
            return o.GetType().GetField(name, all)?.GetValue(o) ?? o.GetType().GetProperty(name, all).GetValue(o);
        }

        // Runs act; every modal form it opens is noted ("Type: caption: message") and closed, the
        // topmost first.
        public static List<string> Answer(Action act)
        {
            List<string> seen = new List<string>();
            Timer t = new Timer { Interval = 200 };
            t.Tick += (s, e) =>
            {
                Form f = Application.OpenForms.Cast<Form>().LastOrDefault(x => x.Modal);
                if (f == null) return;
                FieldInfo msg = f.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic);
                seen.Add(f.GetType().Name + ": " + f.Text + ": " + msg?.GetValue(f));
                f.Close();
            };
            t.Start();
            try
            {
                act();
            }
            finally
            {
                t.Dispose();
            }
            return seen;
        }
    }
}
