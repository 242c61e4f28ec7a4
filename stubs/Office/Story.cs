// Stands in for Word's text storage (no Office runs here): a story is a list of characters in
// which Word's own control characters mark objects - Chr(19)/Chr(20)/Chr(21) field begin,
// separator and end, Chr(2) a note reference, Chr(1) an inline picture, Chr(13) a paragraph end,
// Chr(13)+Chr(7) the end of a table cell or row.
// Every live Range of a story follows its insertions and deletions.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    // One character with the object it marks (field, note, picture, paragraph format) and its font.
    internal sealed class Glyph
    {
        internal readonly char Ch;
        internal object Tag;
        internal Props Fmt;

        internal Glyph(char ch, object tag, Props fmt)
        {
            Ch = ch;
            Tag = tag;
            Fmt = fmt;
        }
    }

    // A bag of named values: a character's font or a paragraph's format.
    internal sealed class Props
    {
        private readonly Dictionary<string, object> values;

        internal Props()
        {
            values = new Dictionary<string, object>();
        }

        internal Props(Props other)
        {
            values = new Dictionary<string, object>(other.values);
        }

        internal IEnumerable<KeyValuePair<string, object>> All => values;

        internal T Get<T>(string name, T def)
        {
            return values.TryGetValue(name, out object v) ? (T)v : def;
        }

        internal void Set(string name, object value)
        {
            values[name] = value;
        }

        internal Props With(string name, object value)
        {
            Props p = new Props(this);
            p.values[name] = value;
            return p;
        }
    }

    internal sealed class FieldData
    {
        internal bool ShowCodes;
    }

    // A footnote or endnote; Length is the size of its text in the notes story.
    internal sealed class NoteData
    {
        internal bool Endnote;
        internal int Length;
        internal List<Glyph> Pending;
    }

    // The note's own number mark at the head of its text in the notes story.
    internal sealed class NoteMark
    {
        internal static readonly NoteMark Instance = new NoteMark();
    }

    internal sealed class PictureData
    {
        internal string Path;
        internal float Width;
        internal float Height;
        internal Core.MsoTriState LockAspectRatio = Core.MsoTriState.msoFalse;
        // The file gave no size (libgdiplus leaves an EMF empty): there is no aspect to keep.
        internal bool NoAspect;
    }

    internal sealed class FieldSpan
    {
        internal int Begin;
        internal int Sep = -1;
        internal int End;
        internal FieldData Data;

        internal int CodeEnd => Sep >= 0 ? Sep : End;
    }

    internal sealed class Story
    {
        internal const char FieldBegin = '\u0013';
        internal const char FieldSep = '\u0014';
        internal const char FieldEnd = '\u0015';
        internal const char NoteChar = '\u0002';
        internal const char PictureChar = '\u0001';
        internal const char ParaChar = '\r';
        internal const char CellChar = '\u0007';

        internal readonly Document Doc;
        internal readonly WdStoryType Type;
        internal readonly List<Glyph> Cells = new List<Glyph>();
        internal readonly List<NoteData> Notes;
        private readonly List<WeakReference<Range>> ranges = new List<WeakReference<Range>>();
        private readonly Props tailPara = new Props();
        private string text;

        internal Story(Document doc, WdStoryType type, string initial)
        {
            Doc = doc;
            Type = type;
            if (type == WdStoryType.wdFootnotesStory || type == WdStoryType.wdEndnotesStory)
            {
                Notes = new List<NoteData>();
            }
            Cells.AddRange(MakeGlyphs(initial, 0));
        }

        internal int Length => Cells.Count;

        internal string Text => text ?? (text = new string(Cells.Select(c => c.Ch).ToArray()));

        internal bool KeepsFinalMark => Notes == null;

        internal void Register(Range r)
        {
            ranges.Add(new WeakReference<Range>(r));
        }

        // A range that comes back to this story may still be on its list.
        internal void Reregister(Range r)
        {
            if (!ranges.Any(w => w.TryGetTarget(out Range x) && x == r)) Register(r);
        }

        private List<Range> LiveRanges()
        {
            List<Range> live = new List<Range>();
            ranges.RemoveAll(w => !w.TryGetTarget(out Range r) || r.Story != this);
            foreach (WeakReference<Range> w in ranges)
            {
                if (w.TryGetTarget(out Range r)) live.Add(r);
            }
            return live;
        }

        // Font of the text typed at pos: that of the character before it, as Word does.
        internal Props FmtAt(int pos)
        {
            if (pos > 0 && pos <= Cells.Count) return Cells[pos - 1].Fmt;
            if (Cells.Count > 0) return Cells[0].Fmt;
            return Doc.DefaultFont;
        }

        // Format of the paragraph holding pos: kept on its paragraph mark.
        internal Props ParaAt(int pos)
        {
            for (int i = Math.Max(pos, 0); i < Cells.Count; i++)
            {
                if (Cells[i].Ch == ParaChar)
                {
                    if (!(Cells[i].Tag is Props)) Cells[i].Tag = new Props();
                    return (Props)Cells[i].Tag;
                }
            }
            return tailPara;
        }

        internal List<Glyph> MakeGlyphs(string s, int pos)
        {
            List<Glyph> list = new List<Glyph>();
            if (string.IsNullOrEmpty(s)) return list;
            Props fmt = FmtAt(pos);
            Props para = ParaAt(pos);
            foreach (char c in s)
            {
                list.Add(new Glyph(c, c == ParaChar ? new Props(para) : null, fmt));
            }
            return list;
        }

        internal void Insert(int pos, List<Glyph> glyphs)
        {
            InsertRaw(pos, glyphs, true);
        }

        private void InsertRaw(int pos, List<Glyph> glyphs, bool growNote)
        {
            int n = glyphs.Count;
            if (n == 0) return;
            pos = Math.Max(0, Math.Min(pos, Cells.Count));
            if (Type != WdStoryType.wdMainTextStory)
            {
                // Notes live only in the main text; elsewhere a reference becomes a plain mark.
                foreach (Glyph g in glyphs)
                {
                    if (g.Tag is NoteData) g.Tag = NoteMark.Instance;
                }
            }
            if (growNote && Notes != null && Notes.Count > 0)
            {
                int s = 0;
                NoteData owner = Notes[Notes.Count - 1];
                foreach (NoteData nd in Notes)
                {
                    if (pos < s + nd.Length)
                    {
                        owner = nd;
                        break;
                    }
                    s += nd.Length;
                }
                owner.Length += n;
            }
            Cells.InsertRange(pos, glyphs);
            text = null;
            foreach (Range r in LiveRanges())
            {
                if (r.StartPos > pos) r.StartPos += n;
                if (r.EndPos > pos) r.EndPos += n;
            }
            if (Type == WdStoryType.wdMainTextStory)
            {
                for (int i = 0; i < n; i++)
                {
                    if (glyphs[i].Tag is NoteData nd) Doc.AddNoteText(nd, pos + i);
                }
            }
        }

        internal void Remove(int start, int end, bool keepFinalMark = true)
        {
            start = Math.Max(0, start);
            end = Math.Min(end, Cells.Count);
            if (end <= start) return;
            List<Glyph> removed = Cells.GetRange(start, end - start);
            if (Notes != null)
            {
                int s = 0;
                foreach (NoteData nd in Notes)
                {
                    int e = s + nd.Length;
                    int overlap = Math.Max(0, Math.Min(end, e) - Math.Max(start, s));
                    s = e;
                    nd.Length -= overlap;
                }
            }
            RemoveRaw(start, end);
            if (Type == WdStoryType.wdMainTextStory)
            {
                foreach (Glyph g in removed)
                {
                    if (g.Tag is NoteData nd) Doc.RemoveNoteText(nd);
                }
            }
            if (keepFinalMark) FixFinalMark();
        }

        private void RemoveRaw(int start, int end)
        {
            int n = end - start;
            Cells.RemoveRange(start, n);
            text = null;
            foreach (Range r in LiveRanges())
            {
                r.StartPos = r.StartPos >= end ? r.StartPos - n : Math.Min(r.StartPos, start);
                r.EndPos = r.EndPos >= end ? r.EndPos - n : Math.Min(r.EndPos, start);
            }
        }

        // The main text and the separators always end with a paragraph mark, as in Word.
        internal void FixFinalMark()
        {
            if (!KeepsFinalMark) return;
            if (Cells.Count == 0 || Cells[Cells.Count - 1].Ch != ParaChar)
            {
                Cells.Add(new Glyph(ParaChar, new Props(tailPara), FmtAt(Cells.Count)));
                text = null;
            }
        }

        internal int NoteStart(NoteData nd)
        {
            int s = 0;
            foreach (NoteData n in Notes)
            {
                if (n == nd) return s;
                s += n.Length;
            }
            return -1;
        }

        internal void InsertNote(int index, NoteData nd, List<Glyph> glyphs)
        {
            int s = 0;
            for (int i = 0; i < index; i++) s += Notes[i].Length;
            InsertRaw(s, glyphs, false);
            nd.Length = glyphs.Count;
            Notes.Insert(index, nd);
        }

        internal void RemoveNote(NoteData nd)
        {
            int s = NoteStart(nd);
            if (s < 0) return;
            RemoveRaw(s, s + nd.Length);
            Notes.Remove(nd);
        }

        // The note whose text holds pos (a position at a boundary belongs to the note after it).
        internal NoteData NoteAt(int pos)
        {
            if (Notes == null || Notes.Count == 0) return null;
            int s = 0;
            foreach (NoteData nd in Notes)
            {
                if (pos < s + nd.Length) return nd;
                s += nd.Length;
            }
            return Notes[Notes.Count - 1];
        }

        internal List<FieldSpan> Fields()
        {
            List<FieldSpan> list = new List<FieldSpan>();
            Stack<FieldSpan> open = new Stack<FieldSpan>();
            for (int i = 0; i < Cells.Count; i++)
            {
                char c = Cells[i].Ch;
                if (c == FieldBegin)
                {
                    if (!(Cells[i].Tag is FieldData)) Cells[i].Tag = new FieldData { ShowCodes = Doc.ActiveWindow.View.ShowFieldCodes };
                    open.Push(new FieldSpan { Begin = i, Data = (FieldData)Cells[i].Tag });
                }
                else if (c == FieldSep && open.Count > 0 && open.Peek().Sep < 0)
                {
                    open.Peek().Sep = i;
                }
                else if (c == FieldEnd && open.Count > 0)
                {
                    FieldSpan f = open.Pop();
                    f.End = i;
                    list.Add(f);
                }
            }
            return list.OrderBy(f => f.Begin).ToList();
        }

        // Characters a reader cannot see: a field's result while its codes show, else its code.
        internal bool[] Hidden()
        {
            bool[] hidden = new bool[Cells.Count];
            foreach (FieldSpan f in Fields())
            {
                int from = f.Data.ShowCodes ? f.Sep : f.Begin + 1;
                int to = f.Data.ShowCodes ? f.End - 1 : (f.Sep >= 0 ? f.Sep : f.End - 1);
                if (f.Data.ShowCodes && f.Sep < 0) continue;
                for (int i = from; i <= to; i++) hidden[i] = true;
            }
            return hidden;
        }

        // Paragraph boundaries: each paragraph runs from one boundary to the next.
        internal List<int> ParaBounds()
        {
            List<int> b = new List<int> { 0 };
            for (int i = 0; i < Cells.Count; i++)
            {
                if (Cells[i].Ch == ParaChar) b.Add(i + 1);
            }
            if (b[b.Count - 1] != Cells.Count) b.Add(Cells.Count);
            return b;
        }

        // Table cells as Word's text marks them: each cell's text ends with Chr(13)+Chr(7) and
        // each row with a further Chr(13)+Chr(7). A row's first cell starts at the start of its
        // paragraph, each other cell right after the one before. A cell is (start, end) of its
        // text without its end mark.
        internal List<int[]> TableCells()
        {
            List<int[]> list = new List<int[]>();
            int after = -1;
            for (int i = 0; i + 1 < Cells.Count; i++)
            {
                if (Cells[i].Ch != ParaChar || Cells[i + 1].Ch != CellChar) continue;
                if (i == after)
                {
                    after = -1;
                }
                else
                {
                    int s = after;
                    if (s < 0)
                    {
                        s = i;
                        while (s > 0 && Cells[s - 1].Ch != ParaChar && Cells[s - 1].Ch != CellChar) s--;
                    }
                    list.Add(new[] { s, i });
                    after = i + 2;
                }
                i++;
            }
            return list;
        }

        internal void SetFmt(int start, int end, string name, object value)
        {
            for (int i = Math.Max(start, 0); i < Math.Min(end, Cells.Count); i++)
            {
                Cells[i].Fmt = Cells[i].Fmt.With(name, value);
            }
        }

        internal static COMException Error(string message)
        {
            return new COMException(message);
        }
    }
}
