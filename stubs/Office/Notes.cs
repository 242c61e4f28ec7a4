// Stands in for Word's Footnotes/Endnotes, Footnote/Endnote and their options
// (Microsoft.Office.Interop.Word): no Office runs here. Add puts a reference mark Chr(2) at the
// range and the note's text (its own mark, a space, the text, a paragraph mark) in the notes story;
// notes are numbered by the order of their references, from StartingNumber, in NumberStyle.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;

namespace Microsoft.Office.Interop.Word
{
    // A document's footnote or endnote options (Range.FootnoteOptions / EndnoteOptions).
    public sealed class NoteOptions
    {
        internal NoteOptions()
        {
        }

        public int StartingNumber { get; set; } = 1;
        public WdNoteNumberStyle NumberStyle { get; set; } = WdNoteNumberStyle.wdNoteNumberStyleArabic;
        public WdNumberingRule NumberingRule { get; set; } = WdNumberingRule.wdRestartContinuous;
    }

    // The notes of one kind that a range holds: by reference in the main text, by text in the
    // notes story; all of them for the document.
    internal static class NoteList
    {
        internal static List<NoteData> Of(Document doc, Range scope, bool endnote)
        {
            Story notes = doc.NoteStory(endnote);
            if (scope == null) return notes.Notes.ToList();
            if (scope.Story == doc.Main)
            {
                List<NoteData> list = new List<NoteData>();
                for (int i = scope.StartPos; i < scope.EndPos; i++)
                {
                    if (doc.Main.Cells[i].Tag is NoteData nd && nd.Endnote == endnote) list.Add(nd);
                }
                return list;
            }
            if (scope.Story != notes) return new List<NoteData>();
            if (scope.StartPos == scope.EndPos)
            {
                NoteData nd = notes.NoteAt(scope.StartPos);
                return nd == null ? new List<NoteData>() : new List<NoteData> { nd };
            }
            List<NoteData> hits = new List<NoteData>();
            int s = 0;
            foreach (NoteData nd in notes.Notes)
            {
                int e = s + nd.Length;
                if (s < scope.EndPos && e > scope.StartPos) hits.Add(nd);
                s = e;
            }
            return hits;
        }

        internal static NoteData Add(Document doc, Range range, bool endnote, object text)
        {
            if (range == null || range.Story != doc.Main) throw Story.Error("This command is not available.");
            string t = text == null || text is Missing ? "" : Convert.ToString(text, CultureInfo.InvariantCulture);
            NoteData nd = new NoteData { Endnote = endnote, Pending = doc.NewNoteText(endnote, t) };
            Props mark = range.Story.FmtAt(range.StartPos).With("Superscript", -1);
            range.Replace(new List<Glyph> { new Glyph(Story.NoteChar, nd, mark) });
            return nd;
        }

        internal static Range Reference(Document doc, NoteData nd)
        {
            int i = doc.Main.Cells.FindIndex(g => g.Tag == nd);
            if (i < 0) throw Story.Error("The object has been deleted.");
            return new Range(doc.Main, i, i + 1);
        }

        // The note's text: after its own mark (also when a field or picture comes before the
        // mark, as for a circled note), before its last paragraph mark.
        internal static Range Text(Document doc, NoteData nd)
        {
            Story notes = doc.NoteStory(nd.Endnote);
            int s = notes.NoteStart(nd);
            if (s < 0) throw Story.Error("The object has been deleted.");
            int e = s + nd.Length;
            if (e > s && notes.Cells[e - 1].Ch == Story.ParaChar) e--;
            int m = notes.Cells.FindIndex(s, e - s, g => g.Tag is NoteMark);
            if (m >= 0) s = m + 1;
            return new Range(notes, s, e);
        }
    }

    public class Footnotes : Items<Footnote>
    {
        private readonly Document doc;

        internal Footnotes(Document doc, Range scope) : base(() => NoteList.Of(doc, scope, false).Select(nd => new Footnote(doc, nd)))
        {
            this.doc = doc;
        }

        public Footnote Add(Range Range, object Reference = null, object Text = null)
        {
            return new Footnote(doc, NoteList.Add(doc, Range, false, Text));
        }

        public Range Separator => new Range(doc.FootnoteSeparator, 0, doc.FootnoteSeparator.Length);
    }

    public class Endnotes : Items<Endnote>
    {
        private readonly Document doc;

        internal Endnotes(Document doc, Range scope) : base(() => NoteList.Of(doc, scope, true).Select(nd => new Endnote(doc, nd)))
        {
            this.doc = doc;
        }

        public Endnote Add(Range Range, object Reference = null, object Text = null)
        {
            return new Endnote(doc, NoteList.Add(doc, Range, true, Text));
        }

        public Range Separator => new Range(doc.EndnoteSeparator, 0, doc.EndnoteSeparator.Length);
    }

    public class Footnote
    {
        private readonly Document doc;
        private readonly NoteData nd;

        internal Footnote(Document doc, NoteData nd)
        {
            this.doc = doc;
            this.nd = nd;
        }

        public Range Reference => NoteList.Reference(doc, nd);

        public Range Range => NoteList.Text(doc, nd);
    }

    public class Endnote
    {
        private readonly Document doc;
        private readonly NoteData nd;

        internal Endnote(Document doc, NoteData nd)
        {
            this.doc = doc;
            this.nd = nd;
        }

        public Range Reference => NoteList.Reference(doc, nd);

        public Range Range => NoteList.Text(doc, nd);
    }
}
