// Stands in for Word's Application, Window, View, Pane, UndoRecord and FontNames
// (Microsoft.Office.Interop.Word): no Office runs here. VB's CreateObject("Word.Application")
// makes this class through its ProgId. Windows, views and the undo record just hold their values.
using System;
using System.Collections.Generic;
using System.Drawing.Text;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComVisible(true)]
    [ProgId("Word.Application")]
    public class Application
    {
        internal Document Active;
        private FontNames fontNames;

        public Application()
        {
            Documents = new Documents(this);
        }

        public Documents Documents { get; }

        public Document ActiveDocument => Active ?? throw Story.Error("This command is not available because no document is open.");

        public Window ActiveWindow => ActiveDocument.ActiveWindow;

        public Selection Selection => ActiveWindow.Selection;

        /// <summary>
        /// This stub always reports 16.0, whereas Word returns the version actually installed.
        /// </summary>
        public string Version => "16.0";

        public bool ScreenUpdating { get; set; } = true;

        public string StatusBar { get; set; } = "";

        public UndoRecord UndoRecord { get; } = new UndoRecord();

        // Times Activate was called: the stand-in has no window to bring forward.
        public int ActivateCount { get; private set; }

        public WdLanguageID Language
        {
            get
            {
                // This stub derives the language from the thread's UI culture, with the invariant
                // culture giving US English. Word reports the language of its own user interface
                // and ignores the .NET thread culture.
                int lcid = CultureInfo.CurrentUICulture.LCID;
                return lcid == CultureInfo.InvariantCulture.LCID ? WdLanguageID.wdEnglishUS : (WdLanguageID)lcid;
            }
        }

        public FontNames FontNames => fontNames ?? (fontNames = new FontNames());

        /// <summary>
        /// This stub only counts the call, while Word's Activate brings its window to the front.
        /// </summary>
        public void Activate()
        {
            ActivateCount++;
        }

        public float CentimetersToPoints(float Centimeters)
        {
            return Centimeters * 28.35f;
        }

        public float InchesToPoints(float Inches)
        {
            return Inches * 72f;
        }

        public float MillimetersToPoints(float Millimeters)
        {
            return Millimeters * 2.835f;
        }

        public float LinesToPoints(float Lines)
        {
            return Lines * 12f;
        }
    }

    // The machine's installed font families.
    public class FontNames : Items<string>
    {
        internal FontNames() : base(Installed())
        {
        }

        private static IEnumerable<string> Installed()
        {
            using (InstalledFontCollection fonts = new InstalledFontCollection())
            {
                return fonts.Families.Select(f => f.Name).ToList();
            }
        }
    }

    public class UndoRecord
    {
        private bool recording;

        public string CustomRecordName { get; private set; } = "";

        // A record started while one is open joins it, as in Word.
        public void StartCustomRecord(string Name = "")
        {
            if (recording) return;
            recording = true;
            CustomRecordName = Name ?? "";
        }

        public void EndCustomRecord()
        {
            recording = false;
            CustomRecordName = "";
        }
    }

    public class Window
    {
        private readonly Document doc;

        internal Window(Document doc)
        {
            this.doc = doc;
            View = new View(doc);
            ActivePane = new Pane(View);
            Selection = new Selection(doc);
        }

        public Selection Selection { get; }

        public View View { get; }

        public Pane ActivePane { get; }

        public string Caption => doc.Name + " - Word";

        public WdWindowState WindowState { get; set; } = WdWindowState.wdWindowStateNormal;

        // Lines scrolled up so far (down counts negative): there is no screen to scroll.
        public int Scrolled { get; private set; }

        public void Activate()
        {
            doc.Activate();
        }

        /// <summary>
        /// ToRight and ToLeft are ignored here and nothing moves on screen, while Word scrolls the
        /// window, sideways as well.
        /// </summary>
        public void LargeScroll(object Down = null, object Up = null, object ToRight = null, object ToLeft = null)
        {
            Scrolled += Amount(Up) - Amount(Down);
        }

        public void PageScroll(object Down = null, object Up = null)
        {
            Scrolled += Amount(Up) - Amount(Down);
        }

        /// <summary>
        /// The body is empty here, while Word scrolls the window until the given range or shape is
        /// visible.
        /// </summary>
        public void ScrollIntoView(object obj, object Start = null)
        {
        }

        private static int Amount(object o)
        {
            return o == null || o is Missing ? 0 : Convert.ToInt32(o);
        }
    }

    public class Pane
    {
        internal Pane(View view)
        {
            View = view;
        }

        public View View { get; }
    }

    public class View
    {
        private readonly Document doc;
        private bool showFieldCodes;
        private WdSpecialPane splitSpecial = WdSpecialPane.wdPaneNone;
        private WdViewType type = WdViewType.wdPrintView;
        private WdSeekView seekView = WdSeekView.wdSeekMainDocument;

        internal View(Document doc)
        {
            this.doc = doc;
        }

        // Switching field codes on or off switches them for every field of the document.
        public bool ShowFieldCodes
        {
            get => showFieldCodes;
            set
            {
                showFieldCodes = value;
                foreach (Story s in new[] { doc.Main, doc.FootnoteStory, doc.EndnoteStory })
                {
                    foreach (FieldSpan f in s.Fields()) f.Data.ShowCodes = value;
                }
            }
        }

        // Print, web and preview views have no split panes.
        public WdViewType Type
        {
            get => type;
            set
            {
                type = value;
                if (value != WdViewType.wdNormalView && value != WdViewType.wdOutlineView) splitSpecial = WdSpecialPane.wdPaneNone;
            }
        }

        // Opening a pane puts the caret at the start of its story.
        public WdSpecialPane SplitSpecial
        {
            get => splitSpecial;
            set
            {
                splitSpecial = value;
                Story s = PaneStory(value);
                if (s != null) doc.ActiveWindow.Selection.SetRange(s, 0, 0);
            }
        }

        public WdSeekView SeekView
        {
            get => seekView;
            set
            {
                seekView = value;
                Story s = value == WdSeekView.wdSeekFootnotes ? doc.FootnoteStory : value == WdSeekView.wdSeekEndnotes ? doc.EndnoteStory : doc.Main;
                doc.ActiveWindow.Selection.SetRange(s, 0, 0);
            }
        }

        private Story PaneStory(WdSpecialPane pane)
        {
            switch (pane)
            {
                case WdSpecialPane.wdPaneFootnotes:
                    return doc.FootnoteStory;
                case WdSpecialPane.wdPaneEndnotes:
                    return doc.EndnoteStory;
                case WdSpecialPane.wdPaneFootnoteSeparator:
                    return doc.FootnoteSeparator;
                case WdSpecialPane.wdPaneFootnoteContinuationSeparator:
                    return doc.FootnoteContinuationSeparator;
                case WdSpecialPane.wdPaneEndnoteSeparator:
                    return doc.EndnoteSeparator;
                case WdSpecialPane.wdPaneEndnoteContinuationSeparator:
                    return doc.EndnoteContinuationSeparator;
                default:
                    return null;
            }
        }
    }
}
