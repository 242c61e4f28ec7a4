// Stands in for Word's Paragraphs, ParagraphFormat, Borders, Font, Tables and Cells
// (Microsoft.Office.Interop.Word): no Office runs here. No layout: a paragraph's format lives on
// its paragraph mark and a character's font on the character; both just hold their values.
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace Microsoft.Office.Interop.Word
{
    public class Paragraphs : Items<Paragraph>
    {
        internal Paragraphs(IEnumerable<Paragraph> items) : base(items)
        {
        }

        public Paragraph First => Count > 0 ? this[1] : null;

        public Paragraph Last => Count > 0 ? this[Count] : null;
    }

    public class Paragraph
    {
        private readonly Range range;

        internal Paragraph(Range range)
        {
            this.range = range;
        }

        public Range Range => range;

        public ParagraphFormat Format
        {
            get => new ParagraphFormat(range);
            set => value?.CopyTo(range);
        }

        public Paragraph Next(object Count = null)
        {
            Range r = range.Next(WdUnits.wdParagraph, Count);
            return r == null ? null : new Paragraph(r);
        }

        public Paragraph Previous(object Count = null)
        {
            Range r = range.Previous(WdUnits.wdParagraph, Count);
            return r == null ? null : new Paragraph(r);
        }

        public WdParagraphAlignment Alignment { get => Format.Alignment; set => Format.Alignment = value; }

        public float LineSpacing { get => Format.LineSpacing; set => Format.LineSpacing = value; }

        public WdLineSpacing LineSpacingRule { get => Format.LineSpacingRule; set => Format.LineSpacingRule = value; }

        public float LineUnitBefore { get => Format.LineUnitBefore; set => Format.LineUnitBefore = value; }

        public float LineUnitAfter { get => Format.LineUnitAfter; set => Format.LineUnitAfter = value; }

        public float SpaceBefore { get => Format.SpaceBefore; set => Format.SpaceBefore = value; }

        public float SpaceAfter { get => Format.SpaceAfter; set => Format.SpaceAfter = value; }

        public int SpaceBeforeAuto { get => Format.SpaceBeforeAuto; set => Format.SpaceBeforeAuto = value; }

        public int SpaceAfterAuto { get => Format.SpaceAfterAuto; set => Format.SpaceAfterAuto = value; }
    }

    // Reads the first paragraph of its range; writes every paragraph the range touches.
    public class ParagraphFormat
    {
        private readonly Range range;

        internal ParagraphFormat(Range range)
        {
            this.range = range;
        }

        /// <summary>
        /// Where the range's paragraphs differ, Word reports wdUndefined (9999999) for a number or
        /// enum property; this stub only reads the first paragraph, so it gives that paragraph's
        /// value.
        /// </summary>
        internal T Get<T>(T def, [CallerMemberName] string name = null)
        {
            return range.Story.ParaAt(range.StartPos).Get(name, def);
        }

        internal void Set(object value, [CallerMemberName] string name = null)
        {
            foreach (Paragraph p in range.Paragraphs)
            {
                p.Range.Story.ParaAt(p.Range.StartPos).Set(name, value);
            }
        }

        internal void CopyTo(Range target)
        {
            Props from = range.Story.ParaAt(range.StartPos);
            foreach (Paragraph p in target.Paragraphs)
            {
                Props to = p.Range.Story.ParaAt(p.Range.StartPos);
                foreach (KeyValuePair<string, object> kv in from.All) to.Set(kv.Key, kv.Value);
            }
        }

        public WdParagraphAlignment Alignment { get => Get(WdParagraphAlignment.wdAlignParagraphLeft); set => Set(value); }

        public WdBaselineAlignment BaseLineAlignment { get => Get(WdBaselineAlignment.wdBaselineAlignAuto); set => Set(value); }

        public float LeftIndent { get => Get(0f); set => Set(value); }

        public float FirstLineIndent { get => Get(0f); set => Set(value); }

        public float CharacterUnitLeftIndent { get => Get(0f); set => Set(value); }

        public float CharacterUnitFirstLineIndent { get => Get(0f); set => Set(value); }

        public float LineSpacing { get => Get(12f); set => Set(value); }

        public WdLineSpacing LineSpacingRule { get => Get(WdLineSpacing.wdLineSpaceSingle); set => Set(value); }

        public float LineUnitBefore { get => Get(0f); set => Set(value); }

        public float LineUnitAfter { get => Get(0f); set => Set(value); }

        public float SpaceBefore { get => Get(0f); set => Set(value); }

        public float SpaceAfter { get => Get(0f); set => Set(value); }

        public int SpaceBeforeAuto { get => Get(0); set => Set(value); }

        public int SpaceAfterAuto { get => Get(0); set => Set(value); }

        public Borders Borders => new Borders(this);
    }

    public class Borders
    {
        private readonly ParagraphFormat format;

        internal Borders(ParagraphFormat format)
        {
            this.format = format;
        }

        [IndexerName("Item")]
        public Border this[WdBorderType Index] => new Border(format, "Border" + (int)Index);
    }

    public class Border
    {
        private readonly ParagraphFormat format;
        private readonly string key;

        internal Border(ParagraphFormat format, string key)
        {
            this.format = format;
            this.key = key;
        }

        public WdLineStyle LineStyle
        {
            get => format.Get(WdLineStyle.wdLineStyleNone, key);
            set => format.Set(value, key);
        }
    }

    // Reads the first character of its range; writes every character in it.
    public class Font
    {
        private readonly Range range;

        internal Font(Range range)
        {
            this.range = range;
        }

        /// <summary>
        /// Where the characters differ, Word gives wdUndefined (9999999) for Size, Bold or Italic
        /// and an empty string for a font name; this stub only reads the first character, so it
        /// gives that character's value.
        /// </summary>
        private T Get<T>(T def, [CallerMemberName] string name = null)
        {
            Props p = range.StartPos < range.Story.Length ? range.Story.Cells[range.StartPos].Fmt : range.Story.FmtAt(range.StartPos);
            return p.Get(name, def);
        }

        private void Set(object value, [CallerMemberName] string name = null)
        {
            range.Story.SetFmt(range.StartPos, range.EndPos, name, value);
        }

        internal void CopyTo(Range target)
        {
            Props from = range.Story.FmtAt(range.StartPos + 1);
            for (int i = target.StartPos; i < target.EndPos; i++) target.Story.Cells[i].Fmt = from;
        }

        public string Name { get => Get(""); set => Set(value); }

        public string NameAscii { get => Get(""); set => Set(value); }

        public string NameFarEast { get => Get(""); set => Set(value); }

        public string NameOther { get => Get(""); set => Set(value); }

        public float Size { get => Get(10.5f); set => Set(value); }

        public int Bold { get => Get(0); set => Set(value); }

        public int Italic { get => Get(0); set => Set(value); }

        public int Superscript { get => Get(0); set => Set(value); }
    }

    // Tables: nothing the code runs asks for one, so none is listed; cells are found in the
    // story's text by their end marks.
    public class Tables : Items<Table>
    {
        internal Tables(IEnumerable<Table> items) : base(items)
        {
        }
    }

    public class Table
    {
        private Table()
        {
        }

        /// <summary>
        /// Word returns the table's range here; this stub only throws, and since the constructor is
        /// private no Table is ever built.
        /// </summary>
        public Range Range => throw Story.Error("The object has been deleted.");
    }

    public class Cells : Items<Cell>
    {
        internal Cells(IEnumerable<Cell> items) : base(items)
        {
        }
    }

    // A cell keeps its text as a live range (without its end mark), so it follows edits.
    public class Cell
    {
        private readonly Range range;

        internal Cell(Range range)
        {
            this.range = range;
        }

        /// <summary>
        /// Word's Cell.Range ends with the end-of-cell mark, so its Text ends in Chr(13) and
        /// Chr(7); this range stops before that mark.
        /// </summary>
        public Range Range => range.Duplicate;
    }
}
