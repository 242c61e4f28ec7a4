// Stands in for Word's Document and Documents (Microsoft.Office.Interop.Word): no Office runs
// here. A document holds the main text, one story for all footnotes and one for all endnotes
// (each note a stretch of it, in the order of the references), and the note separators.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;

namespace Microsoft.Office.Interop.Word
{
    // Word's collections: 1-based, default property Item, For Each. Made from a source, the
    // collection is live, as Word's are: each call reads the document as it stands then.
    public class Items<T> : IEnumerable
    {
        private readonly List<T> list;
        private readonly Func<IEnumerable<T>> source;

        internal Items(IEnumerable<T> items)
        {
            list = items.ToList();
        }

        internal Items(Func<IEnumerable<T>> source)
        {
            this.source = source;
        }

        internal List<T> List => source == null ? list : source().ToList();

        public int Count => List.Count;

        [IndexerName("Item")]
        public T this[int Index]
        {
            get
            {
                if (Index < 1 || Index > List.Count) throw Story.Error("The requested member of the collection does not exist.");
                return List[Index - 1];
            }
        }

        public IEnumerator GetEnumerator()
        {
            return List.GetEnumerator();
        }
    }

    public class Documents : Items<Document>
    {
        private readonly Application app;

        internal Documents(Application app) : base(new Document[0])
        {
            this.app = app;
        }

        /// <summary>
        /// Template, NewTemplate, DocumentType and Visible are ignored here, so every new document
        /// is blank, whereas Word builds it from the given template.
        /// </summary>
        public Document Add(object Template = null, object NewTemplate = null, object DocumentType = null, object Visible = null)
        {
            Document doc = new Document(app, "Document" + (List.Count + 1));
            List.Add(doc);
            app.Active = doc;
            return doc;
        }
    }

    public class Document
    {
        internal readonly Application App;
        internal readonly Props DefaultFont = new Props();
        internal readonly Story Main;
        internal readonly Story FootnoteStory;
        internal readonly Story EndnoteStory;
        internal readonly Story FootnoteSeparator;
        internal readonly Story FootnoteContinuationSeparator;
        internal readonly Story EndnoteSeparator;
        internal readonly Story EndnoteContinuationSeparator;
        internal readonly NoteOptions FootnoteOpts = new NoteOptions();
        internal readonly NoteOptions EndnoteOpts = new NoteOptions();
        internal readonly Dictionary<string, Range> BookmarkMap = new Dictionary<string, Range>(StringComparer.OrdinalIgnoreCase);
        internal readonly List<Style> StyleList;
        private readonly Window window;

        internal Document(Application app, string name)
        {
            App = app;
            Name = name;
            DefaultFont.Set("Name", "Times New Roman");
            DefaultFont.Set("Size", 10.5f);
            Main = new Story(this, WdStoryType.wdMainTextStory, "\r");
            FootnoteStory = new Story(this, WdStoryType.wdFootnotesStory, "");
            EndnoteStory = new Story(this, WdStoryType.wdEndnotesStory, "");
            FootnoteSeparator = new Story(this, WdStoryType.wdFootnoteSeparatorStory, "\u0003\r");
            FootnoteContinuationSeparator = new Story(this, WdStoryType.wdFootnoteContinuationSeparatorStory, "\u0004\r");
            EndnoteSeparator = new Story(this, WdStoryType.wdEndnoteSeparatorStory, "\u0003\r");
            EndnoteContinuationSeparator = new Story(this, WdStoryType.wdEndnoteContinuationSeparatorStory, "\u0004\r");
            // This stub has only these nine built-in styles, and the Styles indexer throws for any
            // other name; Word documents carry many more built-in styles.
            string[] names = { "Normal", "Heading 1", "Heading 2", "Heading 3", "Default Paragraph Font", "Footnote Text", "Footnote Reference", "Endnote Text", "Endnote Reference" };
            StyleList = names.Select(n => new Style(n, true)).ToList();
            window = new Window(this);
        }

        public string Name { get; }

        public Window ActiveWindow => window;

        public Range Content => new Range(Main, 0, Main.Length);

        public Fields Fields => Content.Fields;

        public Footnotes Footnotes => new Footnotes(this, null);

        public Endnotes Endnotes => new Endnotes(this, null);

        public Styles Styles => new Styles(StyleList);

        public Bookmarks Bookmarks => new Bookmarks(this);

        public Range Range(object Start = null, object End = null)
        {
            int s = Start == null || Start is System.Reflection.Missing ? 0 : Convert.ToInt32(Start);
            int e = End == null || End is System.Reflection.Missing ? Main.Length : Convert.ToInt32(End);
            return new Range(Main, s, e);
        }

        public void Activate()
        {
            App.Active = this;
        }

        // No layout: every page and section starts at the top of the main text; notes and
        // bookmarks are found by number and name.
        public Range GoTo(object What = null, object Which = null, object Count = null, object Name = null)
        {
            WdGoToItem what = What == null || What is System.Reflection.Missing ? WdGoToItem.wdGoToPage : (WdGoToItem)Convert.ToInt32(What);
            int n = Count == null || Count is System.Reflection.Missing ? 1 : Convert.ToInt32(Count);
            switch (what)
            {
                case WdGoToItem.wdGoToFootnote:
                case WdGoToItem.wdGoToEndnote:
                    Story notes = NoteStory(what == WdGoToItem.wdGoToEndnote);
                    if (n >= 1 && n <= notes.Notes.Count) return NoteList.Reference(this, notes.Notes[n - 1]);
                    break;
                case WdGoToItem.wdGoToBookmark:
                    string name = Convert.ToString(Name, CultureInfo.InvariantCulture) ?? "";
                    if (BookmarkMap.TryGetValue(name, out Range r)) return r.Duplicate;
                    break;
            }
            // In this stub, pages, sections, lines and other targets all give the start of the
            // main text, while Word goes to the item asked for.
            return new Range(Main, 0, 0);
        }

        internal Story NoteStory(bool endnote)
        {
            return endnote ? EndnoteStory : FootnoteStory;
        }

        internal NoteOptions Options(bool endnote)
        {
            return endnote ? EndnoteOpts : FootnoteOpts;
        }

        // A reference mark came into the main text: its note text goes in at the same place
        // among the notes of its kind.
        internal void AddNoteText(NoteData nd, int refPos)
        {
            Story notes = NoteStory(nd.Endnote);
            if (notes.Notes.Contains(nd)) return;
            int index = 0;
            for (int i = 0; i < refPos; i++)
            {
                if (Main.Cells[i].Tag is NoteData other && other.Endnote == nd.Endnote) index++;
            }
            List<Glyph> glyphs = nd.Pending ?? NewNoteText(nd.Endnote, "");
            nd.Pending = null;
            notes.InsertNote(index, nd, glyphs);
        }

        internal void RemoveNoteText(NoteData nd)
        {
            NoteStory(nd.Endnote).RemoveNote(nd);
        }

        internal List<Glyph> NewNoteText(bool endnote, string text)
        {
            Props mark = DefaultFont.With("Superscript", -1);
            List<Glyph> list = new List<Glyph> { new Glyph(Story.NoteChar, NoteMark.Instance, mark) };
            // Word puts a space after the mark of a note it makes.
            foreach (char c in " " + text)
            {
                list.Add(new Glyph(c, c == '\r' ? NotePara(endnote) : null, DefaultFont));
            }
            list.Add(new Glyph('\r', NotePara(endnote), DefaultFont));
            return list;
        }

        private static Props NotePara(bool endnote)
        {
            Props p = new Props();
            p.Set("Style", endnote ? "Endnote Text" : "Footnote Text");
            return p;
        }

        internal int NoteIndex(NoteData nd)
        {
            return NoteStory(nd.Endnote).Notes.IndexOf(nd);
        }

        internal string NoteNumber(NoteData nd)
        {
            NoteOptions o = Options(nd.Endnote);
            return FormatNumber(o.StartingNumber + NoteIndex(nd), o.NumberStyle);
        }

        internal static string FormatNumber(int n, WdNoteNumberStyle style)
        {
            switch (style)
            {
                case WdNoteNumberStyle.wdNoteNumberStyleUppercaseRoman:
                    return Roman(n);
                case WdNoteNumberStyle.wdNoteNumberStyleLowercaseRoman:
                    return Roman(n).ToLowerInvariant();
                case WdNoteNumberStyle.wdNoteNumberStyleUppercaseLetter:
                    return Letters(n);
                case WdNoteNumberStyle.wdNoteNumberStyleLowercaseLetter:
                    return Letters(n).ToLowerInvariant();
                case WdNoteNumberStyle.wdNoteNumberStyleNumberInCircle:
                    return n >= 1 && n <= 20 ? ((char)(0x2460 + n - 1)).ToString() : n.ToString(CultureInfo.InvariantCulture);
                default:
                    return n.ToString(CultureInfo.InvariantCulture);
            }
        }

        private static string Roman(int n)
        {
            if (n <= 0) return n.ToString(CultureInfo.InvariantCulture);
            int[] v = { 1000, 900, 500, 400, 100, 90, 50, 40, 10, 9, 5, 4, 1 };
            string[] s = { "M", "CM", "D", "CD", "C", "XC", "L", "XL", "X", "IX", "V", "IV", "I" };
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < v.Length; i++)
            {
                while (n >= v[i])
                {
                    sb.Append(s[i]);
                    n -= v[i];
                }
            }
            return sb.ToString();
        }

        // Word repeats the letter past z: aa, bb, ...
        private static string Letters(int n)
        {
            if (n <= 0) return n.ToString(CultureInfo.InvariantCulture);
            return new string((char)('A' + (n - 1) % 26), (n - 1) / 26 + 1);
        }

        /// <summary>
        /// The document as plain text for printing: the main text with fields as {code|result},
        /// note references as [fn n] / [en n], pictures as [pic path WxH], then each note with its
        /// number.
        /// </summary>
        public string Dump()
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(Render(Main, 0, Main.Length));
            foreach (bool endnote in new[] { false, true })
            {
                Story s = NoteStory(endnote);
                if (s.Notes.Count == 0) continue;
                sb.Append(endnote ? "Endnotes:\n" : "Footnotes:\n");
                int start = 0;
                foreach (NoteData nd in s.Notes)
                {
                    sb.Append(NoteNumber(nd)).Append(". ").Append(Render(s, start, start + nd.Length));
                    start += nd.Length;
                }
            }
            return sb.ToString();
        }

        internal string Render(Story s, int start, int end)
        {
            StringBuilder sb = new StringBuilder();
            List<FieldSpan> fields = s.Fields();
            for (int i = start; i < end && i < s.Length; i++)
            {
                Glyph g = s.Cells[i];
                FieldSpan f = g.Ch == Story.FieldBegin ? fields.FirstOrDefault(x => x.Begin == i) : null;
                if (f != null && f.End < end)
                {
                    sb.Append('{').Append(Render(s, i + 1, f.CodeEnd));
                    if (f.Sep >= 0) sb.Append('|').Append(Render(s, f.Sep + 1, f.End));
                    sb.Append('}');
                    i = f.End;
                    continue;
                }
                switch (g.Ch)
                {
                    case '\r':
                        sb.Append('\n');
                        break;
                    case Story.NoteChar:
                        sb.Append(MarkText(s, i, g));
                        break;
                    case Story.PictureChar:
                        PictureData p = g.Tag as PictureData;
                        sb.Append(p == null ? "[pic]" : string.Format(CultureInfo.InvariantCulture, "[pic {0} {1:0.##}x{2:0.##}]", p.Path, p.Width, p.Height));
                        break;
                    case '\u0003':
                        sb.Append("[separator]");
                        break;
                    case '\u0004':
                        sb.Append("[continuation separator]");
                        break;
                    default:
                        if (g.Ch >= ' ' || g.Ch == '\t') sb.Append(g.Ch);
                        break;
                }
            }
            return sb.ToString();
        }

        private string MarkText(Story s, int i, Glyph g)
        {
            NoteData nd = g.Tag as NoteData ?? s.NoteAt(i);
            if (nd == null) return "[mark]";
            return (nd.Endnote ? "[en " : "[fn ") + NoteNumber(nd) + "]";
        }

        // Text as a reader sees it: fields by their result, note marks by their number.
        internal string PlainText(Story s, int start, int end)
        {
            StringBuilder sb = new StringBuilder();
            List<FieldSpan> fields = s.Fields();
            for (int i = start; i < end && i < s.Length; i++)
            {
                Glyph g = s.Cells[i];
                FieldSpan f = g.Ch == Story.FieldBegin ? fields.FirstOrDefault(x => x.Begin == i) : null;
                if (f != null)
                {
                    if (f.Sep >= 0) sb.Append(PlainText(s, f.Sep + 1, f.End));
                    i = f.End;
                }
                else if (g.Ch == Story.NoteChar)
                {
                    NoteData nd = g.Tag as NoteData ?? s.NoteAt(i);
                    if (nd != null) sb.Append(NoteNumber(nd));
                }
                else if (g.Ch != Story.PictureChar && g.Ch != Story.FieldSep && g.Ch != Story.FieldEnd)
                {
                    sb.Append(g.Ch);
                }
            }
            return sb.ToString();
        }
    }

    public class Bookmarks : Items<Bookmark>
    {
        private readonly Document doc;

        internal Bookmarks(Document doc) : base(doc.BookmarkMap.Select(kv => new Bookmark(doc, kv.Key)))
        {
            this.doc = doc;
        }

        [IndexerName("Item")]
        public Bookmark this[string Index]
        {
            get
            {
                if (!doc.BookmarkMap.ContainsKey(Index)) throw Story.Error("The requested member of the collection does not exist.");
                return new Bookmark(doc, Index);
            }
        }

        /// <summary>
        /// This stub accepts any name, including ones with spaces or a leading digit, while Word
        /// rejects bookmark names that are not valid.
        /// </summary>
        public Bookmark Add(string Name, object Range = null)
        {
            Range r = Range as Range ?? doc.ActiveWindow.Selection.Range;
            doc.BookmarkMap[Name] = r.Duplicate;
            return new Bookmark(doc, Name);
        }

        public bool Exists(string Name)
        {
            return doc.BookmarkMap.ContainsKey(Name);
        }
    }

    public class Bookmark
    {
        private readonly Document doc;

        internal Bookmark(Document doc, string name)
        {
            this.doc = doc;
            Name = name;
        }

        public string Name { get; }

        public Range Range => doc.BookmarkMap[Name].Duplicate;
    }

    public class Sections : Items<Section>
    {
        internal Sections(IEnumerable<Section> items) : base(items)
        {
        }
    }

    // The stand-in documents have one section, the whole main text.
    public class Section
    {
        private readonly Document doc;

        internal Section(Document doc)
        {
            this.doc = doc;
        }

        public Range Range => doc.Content;
    }

    public class Styles : Items<Style>
    {
        internal Styles(IEnumerable<Style> items) : base(items)
        {
        }

        [IndexerName("Item")]
        public Style this[string Index] => List.FirstOrDefault(s => string.Equals(s.NameLocal, Index, StringComparison.OrdinalIgnoreCase))
            ?? throw Story.Error("The requested member of the collection does not exist.");
    }

    public class Style
    {
        internal Style(string name, bool builtIn)
        {
            NameLocal = name;
            BuiltIn = builtIn;
        }

        public string NameLocal { get; set; }

        public bool BuiltIn { get; }

        public bool QuickStyle { get; set; }
    }
}
