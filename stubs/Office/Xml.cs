// Stands in for the WordOpenXML / InsertXML round trip of Word (no Office runs here), in the
// stand-in's own small XML: <nic> holding text runs <t>, paragraph marks <p/>, field marks
// <fb/> <fs/> <fe/>, notes <note kind="fn|en"> with their text, note marks <mark/>, pictures
// <pic/> and other control characters <c v="n"/>; fonts and paragraph formats as attributes.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Xml.Linq;

namespace Microsoft.Office.Interop.Word
{
    /// <summary>
    /// Turns a span of a story into the `&lt;nic&gt;` XML and back into glyphs. On the way out, it
    /// joins neighbouring printable characters that share one font object into a `&lt;t&gt;` run.
    /// Each other character becomes its own element, and a note reference carries its text, copied
    /// from the notes story. Bookmarks that lie wholly inside the span follow the content, at
    /// offsets from its start. On the way in, attributes that name a Word Font property become the
    /// glyph's font, on top of the document's default. Attributes starting "para-" become the
    /// paragraph format. Each note keeps its glyphs in Pending, and Bookmarks reads the offsets
    /// back separately. Read only builds the glyph list; it inserts nothing into the story.
    /// </summary>
    internal static class WordXml
    {
        internal static string Write(Story s, int start, int end)
        {
            XElement root = new XElement("nic");
            WriteCells(s, start, end, root);
            // Bookmarks wholly inside the range go along, as in Word's copy.
            foreach (KeyValuePair<string, Range> bm in s.Doc.BookmarkMap)
            {
                Range r = bm.Value;
                if (r.Story != s || r.StartPos < start || r.EndPos > end) continue;
                root.Add(new XElement("bm", new XAttribute("name", bm.Key), new XAttribute("s", r.StartPos - start), new XAttribute("e", r.EndPos - start)));
            }
            return root.ToString(SaveOptions.DisableFormatting);
        }

        private static void WriteCells(Story s, int start, int end, XElement parent)
        {
            StringBuilder run = new StringBuilder();
            Props runFmt = null;
            for (int i = start; i < end && i < s.Length; i++)
            {
                Glyph g = s.Cells[i];
                bool plain = g.Ch >= ' ' || g.Ch == '\t';
                if (plain && run.Length > 0 && g.Fmt == runFmt)
                {
                    run.Append(g.Ch);
                    continue;
                }
                if (run.Length > 0) parent.Add(Attrs(new XElement("t", run.ToString()), runFmt));
                run.Clear();
                if (plain)
                {
                    run.Append(g.Ch);
                    runFmt = g.Fmt;
                    continue;
                }
                parent.Add(Attrs(Special(s, i, g), g.Fmt));
            }
            if (run.Length > 0) parent.Add(Attrs(new XElement("t", run.ToString()), runFmt));
        }

        private static XElement Special(Story s, int i, Glyph g)
        {
            switch (g.Ch)
            {
                case Story.ParaChar:
                    XElement p = new XElement("p");
                    if (g.Tag is Props para) Attrs(p, para, "para-");
                    return p;
                case Story.FieldBegin:
                    return new XElement("fb", new XAttribute("show", g.Tag is FieldData f && f.ShowCodes));
                case Story.FieldSep:
                    return new XElement("fs");
                case Story.FieldEnd:
                    return new XElement("fe");
                case Story.PictureChar when g.Tag is PictureData pic:
                    return new XElement("pic", new XAttribute("path", pic.Path ?? ""),
                        new XAttribute("w", pic.Width.ToString("R", CultureInfo.InvariantCulture)),
                        new XAttribute("h", pic.Height.ToString("R", CultureInfo.InvariantCulture)),
                        new XAttribute("lock", (int)pic.LockAspectRatio));
                case Story.NoteChar when g.Tag is NoteData nd:
                    XElement note = new XElement("note", new XAttribute("kind", nd.Endnote ? "en" : "fn"));
                    Story notes = s.Doc.NoteStory(nd.Endnote);
                    int ns = notes.NoteStart(nd);
                    if (ns >= 0) WriteCells(notes, ns, ns + nd.Length, note);
                    return note;
                case Story.NoteChar:
                    return new XElement("mark");
                default:
                    return new XElement("c", new XAttribute("v", (int)g.Ch));
            }
        }

        private static XElement Attrs(XElement e, Props p, string prefix = "")
        {
            if (p == null) return e;
            foreach (KeyValuePair<string, object> kv in p.All)
            {
                object v = kv.Value is float f ? f.ToString("R", CultureInfo.InvariantCulture) : kv.Value is Enum en ? Convert.ToInt32(en).ToString(CultureInfo.InvariantCulture) : kv.Value;
                e.SetAttributeValue(prefix + kv.Key, v);
            }
            return e;
        }

        // The bookmarks the XML carries, with their offsets in the inserted text.
        internal static List<KeyValuePair<string, int[]>> Bookmarks(string xml)
        {
            XElement root = XElement.Parse(xml ?? "", LoadOptions.PreserveWhitespace);
            return root.Elements("bm").Select(e => new KeyValuePair<string, int[]>((string)e.Attribute("name"), new[] { (int)e.Attribute("s"), (int)e.Attribute("e") })).ToList();
        }

        internal static List<Glyph> Read(Story s, string xml, int pos)
        {
            XElement root;
            try
            {
                root = XElement.Parse(xml ?? "", LoadOptions.PreserveWhitespace);
            }
            catch (System.Xml.XmlException)
            {
                throw Story.Error("XML markup cannot be inserted in the specified location.");
            }
            if (root.Name.LocalName != "nic") return s.MakeGlyphs(root.Value, pos);
            List<Glyph> list = new List<Glyph>();
            ReadInto(root, list, s.Doc);
            return list;
        }

        private static void ReadInto(XElement parent, List<Glyph> list, Document doc)
        {
            foreach (XElement e in parent.Elements())
            {
                Props fmt = FontOf(e, doc.DefaultFont);
                switch (e.Name.LocalName)
                {
                    case "t":
                        list.AddRange(e.Value.Select(c => new Glyph(c, null, fmt)));
                        break;
                    case "p":
                        list.Add(new Glyph(Story.ParaChar, ParaOf(e), fmt));
                        break;
                    case "fb":
                        list.Add(new Glyph(Story.FieldBegin, new FieldData { ShowCodes = (bool?)e.Attribute("show") ?? false }, fmt));
                        break;
                    case "fs":
                        list.Add(new Glyph(Story.FieldSep, null, fmt));
                        break;
                    case "fe":
                        list.Add(new Glyph(Story.FieldEnd, null, fmt));
                        break;
                    case "pic":
                        list.Add(new Glyph(Story.PictureChar, new PictureData
                        {
                            Path = (string)e.Attribute("path"),
                            Width = float.Parse((string)e.Attribute("w") ?? "0", CultureInfo.InvariantCulture),
                            Height = float.Parse((string)e.Attribute("h") ?? "0", CultureInfo.InvariantCulture),
                            LockAspectRatio = (Core.MsoTriState)((int?)e.Attribute("lock") ?? 0)
                        }, fmt));
                        break;
                    case "note":
                        NoteData nd = new NoteData { Endnote = (string)e.Attribute("kind") == "en", Pending = new List<Glyph>() };
                        ReadInto(e, nd.Pending, doc);
                        list.Add(new Glyph(Story.NoteChar, nd, fmt));
                        break;
                    case "mark":
                        list.Add(new Glyph(Story.NoteChar, NoteMark.Instance, fmt));
                        break;
                    case "c":
                        list.Add(new Glyph((char)((int?)e.Attribute("v") ?? 32), null, fmt));
                        break;
                }
            }
        }

        private static Props FontOf(XElement e, Props def)
        {
            Props p = new Props(def);
            foreach (XAttribute a in e.Attributes())
            {
                PropertyInfo pi = typeof(Font).GetProperty(a.Name.LocalName);
                if (pi != null) p.Set(pi.Name, Parse(a.Value, pi.PropertyType));
            }
            return p;
        }

        private static Props ParaOf(XElement e)
        {
            Props p = new Props();
            foreach (XAttribute a in e.Attributes().Where(x => x.Name.LocalName.StartsWith("para-", StringComparison.Ordinal)))
            {
                string name = a.Name.LocalName.Substring(5);
                if (name.StartsWith("Border", StringComparison.Ordinal))
                {
                    p.Set(name, Parse(a.Value, typeof(WdLineStyle)));
                    continue;
                }
                if (name == "Style")
                {
                    p.Set(name, a.Value);
                    continue;
                }
                PropertyInfo pi = typeof(ParagraphFormat).GetProperty(name);
                if (pi != null) p.Set(name, Parse(a.Value, pi.PropertyType));
            }
            return p;
        }

        private static object Parse(string v, Type t)
        {
            if (t.IsEnum) return Enum.ToObject(t, int.Parse(v, CultureInfo.InvariantCulture));
            return Convert.ChangeType(v, t, CultureInfo.InvariantCulture);
        }
    }
}
