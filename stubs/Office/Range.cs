// Stands in for Word's Range (Microsoft.Office.Interop.Word): no Office runs here.
// A Range is (story, Start, End); it stays valid as text is inserted or deleted around it.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace Microsoft.Office.Interop.Word
{
    public class Range
    {
        internal Story Story;
        internal int StartPos;
        internal int EndPos;
        private Find find;

        internal Range(Story story, int start, int end)
        {
            Story = story;
            StartPos = Clamp(Math.Min(start, end));
            EndPos = Clamp(Math.Max(start, end));
            story.Register(this);
        }

        private int Clamp(int pos)
        {
            return Math.Max(0, Math.Min(pos, Story.Length));
        }

        internal static WdUnits UnitOf(object unit)
        {
            return unit == null || unit is Missing ? WdUnits.wdCharacter : (WdUnits)Convert.ToInt32(unit);
        }

        internal static int CountOf(object count)
        {
            return count == null || count is Missing ? 1 : Convert.ToInt32(count);
        }

        internal void SetRange(Story story, int start, int end)
        {
            if (story != Story)
            {
                Story = story;
                story.Reregister(this);
            }
            StartPos = Clamp(start);
            EndPos = Math.Max(StartPos, Clamp(end));
        }

        public int Start
        {
            get => StartPos;
            set
            {
                StartPos = Clamp(value);
                if (EndPos < StartPos) EndPos = StartPos;
            }
        }

        public int End
        {
            get => EndPos;
            set
            {
                EndPos = Clamp(value);
                if (StartPos > EndPos) StartPos = EndPos;
            }
        }

        public string Text
        {
            get => Story.Text.Substring(StartPos, EndPos - StartPos);
            set => Replace(Story.MakeGlyphs(value, StartPos));
        }

        public Document Document => Story.Doc;

        public WdStoryType StoryType => Story.Type;

        public Range Duplicate => new Range(Story, StartPos, EndPos);

        public Find Find => find ?? (find = new Find(this));

        public Font Font
        {
            get => new Font(Duplicate);
            set => value?.CopyTo(this);
        }

        public ParagraphFormat ParagraphFormat
        {
            get => new ParagraphFormat(Duplicate);
            set => value?.CopyTo(this);
        }

        public Characters Characters
        {
            get
            {
                if (StartPos == EndPos) return new Characters(StartPos < Story.Length ? new[] { new Range(Story, StartPos, StartPos + 1) } : new Range[0]);
                return new Characters(Enumerable.Range(StartPos, EndPos - StartPos).Select(i => new Range(Story, i, i + 1)));
            }
        }

        public Paragraphs Paragraphs
        {
            get
            {
                List<int> b = Story.ParaBounds();
                List<Paragraph> list = new List<Paragraph>();
                for (int i = 0; i + 1 < b.Count; i++)
                {
                    bool hit = StartPos == EndPos
                        ? b[i] <= StartPos && (StartPos < b[i + 1] || i + 2 == b.Count)
                        : b[i] < EndPos && b[i + 1] > StartPos;
                    if (hit) list.Add(new Paragraph(new Range(Story, b[i], b[i + 1])));
                }
                return new Paragraphs(list);
            }
        }

        // Fields that lie in the range or hold it, in the order of their beginnings. The live
        // collections below keep a copy of the range, which follows the edits around it.
        public Fields Fields
        {
            get
            {
                Range r = Duplicate;
                return new Fields(r, () => r.Story.Fields().Where(f => r.StartPos == r.EndPos
                    ? f.Begin < r.StartPos && r.StartPos <= f.End
                    : f.Begin < r.EndPos && f.End >= r.StartPos).Select(f => new Field(r.Story, f.Data)));
            }
        }

        public Footnotes Footnotes => new Footnotes(Story.Doc, Duplicate);

        public Endnotes Endnotes => new Endnotes(Story.Doc, Duplicate);

        public NoteOptions FootnoteOptions => Story.Doc.FootnoteOpts;

        public NoteOptions EndnoteOptions => Story.Doc.EndnoteOpts;

        public InlineShapes InlineShapes
        {
            get
            {
                Range r = Duplicate;
                return new InlineShapes(r, () => Enumerable.Range(r.StartPos, r.EndPos - r.StartPos)
                    .Where(i => r.Story.Cells[i].Ch == Story.PictureChar && r.Story.Cells[i].Tag is PictureData)
                    .Select(i => new InlineShape(r.Story, (PictureData)r.Story.Cells[i].Tag)));
            }
        }

        // Nothing the code runs asks for a table itself: the list stays empty.
        public Tables Tables => new Tables(new Table[0]);

        // The table cells the range touches (a collapsed range: the cell holding it); outside a
        // table Word throws.
        public Cells Cells
        {
            get
            {
                List<Cell> list = Story.TableCells()
                    .Where(c => StartPos == EndPos ? c[0] <= StartPos && StartPos <= c[1] : c[0] < EndPos && c[1] + 2 > StartPos)
                    .Select(c => new Cell(new Range(Story, c[0], c[1]))).ToList();
                if (list.Count == 0) throw Story.Error("The requested member of the collection does not exist.");
                return new Cells(list);
            }
        }

        /// <summary>
        /// Word lists the sections the range touches; this stub always gives exactly one section,
        /// whatever the range.
        /// </summary>
        public Sections Sections => new Sections(new[] { new Section(Story.Doc) });

        // No layout: the whole document is one page of one section.
        public object Information(WdInformation Type)
        {
            switch (Type)
            {
                case WdInformation.wdActiveEndAdjustedPageNumber:
                case WdInformation.wdActiveEndSectionNumber:
                case WdInformation.wdActiveEndPageNumber:
                case WdInformation.wdNumberOfPagesInDocument:
                    return 1;
                case WdInformation.wdInFootnote:
                    return Story.Type == WdStoryType.wdFootnotesStory;
                case WdInformation.wdInEndnote:
                    return Story.Type == WdStoryType.wdEndnotesStory;
                case WdInformation.wdInFootnoteEndnotePane:
                    return Story.Type == WdStoryType.wdFootnotesStory || Story.Type == WdStoryType.wdEndnotesStory;
                // Any other type gives false in this stub, where Word gives its real answer, for
                // instance True for wdWithInTable inside a table, or a number for a position.
                default:
                    return false;
            }
        }

        public string WordOpenXML => WordXml.Write(Story, StartPos, EndPos);

        /// <summary>
        /// Transform is ignored in this stub; Word applies it as an XSL transform to the XML before
        /// inserting.
        /// </summary>
        public void InsertXML(string XML, object Transform = null)
        {
            Replace(WordXml.Read(Story, XML, StartPos));
            foreach (KeyValuePair<string, int[]> bm in WordXml.Bookmarks(XML))
            {
                Story.Doc.BookmarkMap[bm.Key] = new Range(Story, StartPos + bm.Value[0], StartPos + bm.Value[1]);
            }
        }

        // Replaces the range's content; the range then covers the new content.
        internal void Replace(List<Glyph> glyphs)
        {
            int s = StartPos;
            if (EndPos > StartPos) Story.Remove(StartPos, EndPos, false);
            Story.Insert(s, glyphs);
            Story.FixFinalMark();
            SetRange(Story, s, s + glyphs.Count);
        }

        public void InsertAfter(string Text)
        {
            int s = StartPos;
            int e = EndPos;
            List<Glyph> glyphs = Story.MakeGlyphs(Text, e);
            Story.Insert(e, glyphs);
            SetRange(Story, s, e + glyphs.Count);
        }

        public void Collapse(object Direction = null)
        {
            int d = Direction == null || Direction is Missing ? (int)WdCollapseDirection.wdCollapseStart : Convert.ToInt32(Direction);
            if (d == (int)WdCollapseDirection.wdCollapseEnd) StartPos = EndPos;
            else EndPos = StartPos;
        }

        // A collapsed range deletes the units after it (before it for a negative count).
        public int Delete(object Unit = null, object Count = null)
        {
            if (EndPos > StartPos)
            {
                Story.Remove(StartPos, EndPos);
                return 1;
            }
            int n = CountOf(Count);
            int target = Step(StartPos, UnitOf(Unit), n, out int moved);
            int a = Math.Min(StartPos, target);
            int b = Math.Max(StartPos, target);
            // Like the Delete key, this leaves a field's marks alone.
            for (int i = a; i < b; i++)
            {
                char c = Story.Cells[i].Ch;
                if (c == Story.FieldBegin || c == Story.FieldSep || c == Story.FieldEnd) return 0;
            }
            Story.Remove(a, b);
            return Math.Abs(moved);
        }

        // Position reached from pos after count units (characters or paragraphs).
        internal int Step(int pos, WdUnits unit, int count, out int moved)
        {
            moved = 0;
            if (unit == WdUnits.wdStory)
            {
                moved = count == 0 ? 0 : Math.Sign(count);
                return count > 0 ? Story.Length : count < 0 ? 0 : pos;
            }
            if (unit == WdUnits.wdParagraph)
            {
                List<int> b = Story.ParaBounds();
                while (count > 0)
                {
                    int next = b.FirstOrDefault(x => x > pos);
                    if (next <= pos) break;
                    pos = next;
                    count--;
                    moved++;
                }
                while (count < 0)
                {
                    int prev = b.LastOrDefault(x => x < pos);
                    if (pos == 0) break;
                    pos = prev;
                    count++;
                    moved--;
                }
                return pos;
            }
            // Any unit other than wdStory and wdParagraph, such as wdWord or wdSentence, counts as
            // single characters in this stub, where Word steps by whole words or sentences.
            int target = Clamp(pos + count);
            moved = target - pos;
            return target;
        }

        public int Move(object Unit = null, object Count = null)
        {
            int n = CountOf(Count);
            if (n == 0) return 0;
            int extra = 0;
            if (StartPos != EndPos)
            {
                // Collapsing a range that is not collapsed counts as one unit.
                Collapse(n > 0 ? WdCollapseDirection.wdCollapseEnd : WdCollapseDirection.wdCollapseStart);
                extra = Math.Sign(n);
                n -= extra;
            }
            int pos = Step(StartPos, UnitOf(Unit), n, out int moved);
            StartPos = EndPos = pos;
            return moved + extra;
        }

        public int MoveStart(object Unit = null, object Count = null)
        {
            int pos = Step(StartPos, UnitOf(Unit), CountOf(Count), out int moved);
            Start = pos;
            return moved;
        }

        public int MoveEnd(object Unit = null, object Count = null)
        {
            int pos = Step(EndPos, UnitOf(Unit), CountOf(Count), out int moved);
            End = pos;
            return moved;
        }

        public void WholeStory()
        {
            StartPos = 0;
            EndPos = Story.Length;
        }

        public bool InRange(Range Range)
        {
            return Range != null && Range.Story == Story && StartPos >= Range.StartPos && EndPos <= Range.EndPos;
        }

        public void Select()
        {
            Story.Doc.ActiveWindow.Selection.SetRange(Story, StartPos, EndPos);
            Story.Doc.Activate();
        }

        // The unit after the range (Next) or before it (Previous), or Nothing at the story's edge.
        public Range Next(object Unit = null, object Count = null)
        {
            return Neighbour(UnitOf(Unit), CountOf(Count));
        }

        public Range Previous(object Unit = null, object Count = null)
        {
            return Neighbour(UnitOf(Unit), -CountOf(Count));
        }

        private Range Neighbour(WdUnits unit, int count)
        {
            if (unit == WdUnits.wdParagraph)
            {
                List<int> b = Story.ParaBounds();
                int anchor = count > 0 ? Math.Max(EndPos - 1, StartPos) : StartPos;
                int k = 0;
                while (k + 2 < b.Count && b[k + 1] <= anchor) k++;
                int target = k + count;
                if (target < 0 || target + 1 >= b.Count) return null;
                return new Range(Story, b[target], b[target + 1]);
            }
            // Units other than wdParagraph are taken as characters in this stub, so Next(wdWord)
            // gives one character, where Word gives a whole word.
            int p = count > 0 ? EndPos + count - 1 : StartPos + count;
            if (p < 0 || p >= Story.Length) return null;
            return new Range(Story, p, p + 1);
        }
    }

    public class Characters : Items<Range>
    {
        internal Characters(IEnumerable<Range> items) : base(items)
        {
        }

        public Range First => Count > 0 ? this[1] : null;
    }
}
