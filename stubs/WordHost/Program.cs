// Stands in for Word hosting the add-in: Word opens a document, loads the COM add-in
// WordAddin_NIC.Connect, asks it for its ribbon, calls the ribbon's callbacks as it draws the
// controls, and runs a control's onAction when the user presses it (only while it is visible and
// enabled). Here the document comes from a text file (one paragraph a line) and the presses from
// the command line: WordHost.exe doc.txt [controlId ...]
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.Xml.Linq;
using Extensibility;
using Microsoft.Office.Core;
using WordAddin_NIC;
using Word = Microsoft.Office.Interop.Word;

namespace WordHost
{
    // The ribbon as the add-in sees it: Invalidate asks Word to call the callbacks again.
    class RibbonUI : IRibbonUI
    {
        public void Invalidate()
        {
            Console.WriteLine("ribbon: Invalidate");
        }

        public void InvalidateControl(string ControlID)
        {
            Console.WriteLine("ribbon: InvalidateControl " + ControlID);
        }
    }

    class RibbonControl : IRibbonControl
    {
        public RibbonControl(string id, object context)
        {
            Id = id;
            Context = context;
        }

        public string Id { get; }

        public object Context { get; }

        public string Tag => "";
    }

    static class Program
    {
        static object addin;
        static object window;

        [STAThread]
        static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: WordHost.exe doc.txt [controlId ...]");
                return 2;
            }
            Word.Application app = new Word.Application();
            Word.Document doc = app.Documents.Add();
            string[] lines = File.ReadAllLines(args[0]);
            if (lines.Length > 0) doc.Range(0, 0).InsertAfter(string.Join("\r", lines));
            window = app.ActiveWindow;

            Connect connect = new Connect();
            addin = connect;
            Array custom = new object[0];
            connect.OnConnection(app, ext_ConnectMode.ext_cm_Startup, connect, ref custom);
            XDocument ui = XDocument.Parse(connect.GetCustomUI("Microsoft.Word.Document"));
            List<XElement> controls = ui.Descendants().Where(e => e.Attribute("id") != null).ToList();
            Console.WriteLine("controls: " + string.Join(" ", controls.Select(e => (string)e.Attribute("id"))));
            connect.OnStartupComplete(ref custom);
            Call((string)ui.Root.Attribute("onLoad"), new RibbonUI());
            foreach (XElement c in controls) Console.WriteLine(Describe(c));

            foreach (string id in args.Skip(1))
            {
                XElement c = controls.FirstOrDefault(e => (string)e.Attribute("id") == id);
                if (c == null)
                    Console.WriteLine("press " + id + ": no such control");
                else if (!State(c, "getVisible", "visible"))
                    Console.WriteLine("press " + id + ": hidden");
                else if (!State(c, "getEnabled", "enabled"))
                    Console.WriteLine("press " + id + ": disabled");
                else
                {
                    Console.WriteLine("press " + id);
                    Call((string)c.Attribute("onAction"), new RibbonControl(id, window));
                }
            }
            // The user works in the forms the add-in left open; Word goes on when they are closed.
            while (Application.OpenForms.Cast<Form>().Any(f => f.Visible))
            {
                Application.DoEvents();
                System.Threading.Thread.Sleep(50);
            }

            Console.WriteLine("document:");
            Console.WriteLine(doc.Dump());
            connect.OnBeginShutdown(ref custom);
            connect.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref custom);
            Console.WriteLine("unloaded");
            return 0;
        }

        // Word calls a callback by the name the ribbon XML gives; an error in it is not shown.
        static object Call(string name, object arg)
        {
            if (string.IsNullOrEmpty(name)) return null;
            MethodInfo m = addin.GetType().GetMethod(name);
            if (m == null)
            {
                Console.WriteLine("callback " + name + ": not found");
                return null;
            }
            try
            {
                return m.Invoke(addin, new[] { arg });
            }
            catch (TargetInvocationException e)
            {
                Console.WriteLine("callback " + name + ": " + e.InnerException.GetType().Name + ": " + e.InnerException.Message);
                return null;
            }
        }

        static bool State(XElement c, string callback, string attribute)
        {
            if (c.Attribute(callback) != null) return Call((string)c.Attribute(callback), new RibbonControl((string)c.Attribute("id"), window)) as bool? ?? true;
            return (string)c.Attribute(attribute) != "false";
        }

        static string Describe(XElement c)
        {
            string id = (string)c.Attribute("id");
            string s = "  " + c.Name.LocalName + " " + id + " \"" + (string)c.Attribute("label") + "\"";
            s += State(c, "getVisible", "visible") ? " visible" : " hidden";
            s += State(c, "getEnabled", "enabled") ? " enabled" : " disabled";
            if (c.Attribute("getImage") != null)
            {
                System.Drawing.Image img = Call((string)c.Attribute("getImage"), new RibbonControl(id, window)) as System.Drawing.Image;
                s += img == null ? " image:none" : " image:" + img.Width + "x" + img.Height;
            }
            if (c.Attribute("getSupertip") != null) s += " supertip:\"" + Call((string)c.Attribute("getSupertip"), new RibbonControl(id, window)) + "\"";
            return s;
        }
    }
}
