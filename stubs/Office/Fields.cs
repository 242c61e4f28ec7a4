// Stands in for Word's Fields and Field (Microsoft.Office.Interop.Word): no Office runs here.
// A field is Chr(19) code Chr(20) result Chr(21) in a story; Update computes SEQ (its place among
// the SEQ fields of the same name), NOTEREF (the number of the note in a bookmark) and REF (a
// bookmark's text).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;

namespace Microsoft.Office.Interop.Word
{
    public class Fields : Items<Field>
    {
        private readonly Range scope;

        internal Fields(Range scope, Func<IEnumerable<Field>> items) : base(items)
        {
            this.scope = scope;
        }

        public Field Add(Range Range, object Type = null, object Text = null, object PreserveFormatting = null)
        {
            // A null Range falls back to the range the collection was taken from in this stub,
            // whereas Word's Fields.Add takes Range as a required argument.
            Range target = Range ?? scope;
            Story s = target.Story;
            Selection sel = s.Doc.ActiveWindow.Selection;
            bool atSelection = sel.R.Story == s && sel.R.StartPos == target.StartPos && sel.R.EndPos == target.EndPos;

            string text = Text == null || Text is Missing ? "" : Convert.ToString(Text, CultureInfo.InvariantCulture);
            WdFieldType type = Type == null || Type is Missing ? WdFieldType.wdFieldEmpty : (WdFieldType)Convert.ToInt32(Type);
            string keyword = Field.KeywordOf(type);
            string code = keyword.Length > 0 ? keyword + (text.Length > 0 ? " " + text : "") : text;
            if (PreserveFormatting != null && !(PreserveFormatting is Missing) && Convert.ToBoolean(PreserveFormatting))
            {
                code += " \\* MERGEFORMAT";
            }
            if (code.Length > 0) code = " " + code + " ";

            FieldData data = new FieldData { ShowCodes = s.Doc.ActiveWindow.View.ShowFieldCodes };
            Props fmt = s.FmtAt(target.StartPos);
            List<Glyph> glyphs = new List<Glyph> { new Glyph(Story.FieldBegin, data, fmt) };
            glyphs.AddRange(code.Select(c => new Glyph(c, null, fmt)));
            // An empty field { } has no result part until an update gives it one.
            if (code.Length > 0) glyphs.Add(new Glyph(Story.FieldSep, null, fmt));
            glyphs.Add(new Glyph(Story.FieldEnd, null, fmt));
            target.Replace(glyphs);

            Field field = new Field(s, data);
            field.Update();
            if (atSelection)
            {
                // Inserted at the caret, the field leaves the caret after it.
                int end = field.Span().End + 1;
                sel.SetRange(s, end, end);
            }
            return field;
        }
    }

    public class Field
    {
        private readonly Story story;
        private readonly FieldData data;

        internal Field(Story story, FieldData data)
        {
            this.story = story;
            this.data = data;
        }

        internal static string KeywordOf(WdFieldType type)
        {
            switch (type)
            {
                case WdFieldType.wdFieldRef:
                    return "REF";
                case WdFieldType.wdFieldSequence:
                    return "SEQ";
                case WdFieldType.wdFieldPage:
                    return "PAGE";
                case WdFieldType.wdFieldFormula:
                    return "EQ";
                case WdFieldType.wdFieldNoteRef:
                    return "NOTEREF";
                default:
                    return "";
            }
        }

        internal FieldSpan Span()
        {
            return story.Fields().FirstOrDefault(f => f.Data == data) ?? throw Story.Error("The object has been deleted.");
        }

        public Range Code
        {
            get
            {
                FieldSpan f = Span();
                return new Range(story, f.Begin + 1, f.CodeEnd);
            }
            set
            {
                Code.Text = value?.Text ?? "";
            }
        }

        // A field without a result part gives the point just after its end mark.
        public Range Result
        {
            get
            {
                FieldSpan f = Span();
                return f.Sep >= 0 ? new Range(story, f.Sep + 1, f.End) : new Range(story, f.End + 1, f.End + 1);
            }
        }

        public bool ShowCodes
        {
            get => data.ShowCodes;
            set => data.ShowCodes = value;
        }

        // The kind follows the first word of the code, as in Word.
        public WdFieldType Type
        {
            get
            {
                FieldSpan f = Span();
                string word = CodeWords(f).FirstOrDefault() ?? "";
                foreach (WdFieldType t in Enum.GetValues(typeof(WdFieldType)))
                {
                    if (KeywordOf(t).Length > 0 && string.Equals(KeywordOf(t), word, StringComparison.OrdinalIgnoreCase)) return t;
                }
                // Only REF, SEQ, PAGE, EQ and NOTEREF are recognised here, so any other code, such
                // as PAGEREF or TOC, gives wdFieldEmpty, while Word reports each field's own type.
                return WdFieldType.wdFieldEmpty;
            }
        }

        private string[] CodeWords(FieldSpan f)
        {
            string code = story.Doc.PlainText(story, f.Begin + 1, f.CodeEnd);
            return code.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries);
        }

        public void Select()
        {
            FieldSpan f = Span();
            new Range(story, f.Begin, f.End + 1).Select();
        }

        public void Delete()
        {
            FieldSpan f = Span();
            story.Remove(f.Begin, f.End + 1);
        }

        public bool Update()
        {
            FieldSpan f = Span();
            foreach (FieldSpan inner in story.Fields().Where(x => x.Begin > f.Begin && x.End < f.CodeEnd).ToList())
            {
                new Field(story, inner.Data).Update();
            }
            f = Span();
            string[] words = CodeWords(f);
            if (words.Length == 0) return true;
            string result;
            switch (words[0].ToUpperInvariant())
            {
                case "SEQ":
                    if (words.Length < 2) return false;
                    List<FieldSpan> all = story.Fields();
                    // This counts every SEQ field of the same name from the story start up to and
                    // including this one, and ignores switches such as \r (reset) and \c (repeat),
                    // which Word honours. For example, with fields SEQ Table, SEQ Figure, SEQ
                    // Table, the third field gets 2.
                    int n = all.Count(x => x.Begin <= f.Begin && IsSeq(x, words[1]));
                    result = n.ToString(CultureInfo.InvariantCulture);
                    break;
                case "NOTEREF":
                    result = words.Length < 2 ? null : NoteNumberIn(words[1]);
                    break;
                case "REF":
                    result = words.Length < 2 ? null : BookmarkText(words[1]);
                    break;
                // PAGE always gives 1 in this stub, whatever page the field is on, whereas Word
                // gives the page the field actually falls on.
                case "PAGE":
                    result = "1";
                    break;
                default:
                    return true;
            }
            SetResult(result ?? "Error! Reference source not found.");
            return result != null;
        }

        private bool IsSeq(FieldSpan x, string name)
        {
            string[] w = CodeWords(x);
            return w.Length >= 2 && string.Equals(w[0], "SEQ", StringComparison.OrdinalIgnoreCase) && string.Equals(w[1], name, StringComparison.OrdinalIgnoreCase);
        }

        private string NoteNumberIn(string bookmark)
        {
            Document doc = story.Doc;
            if (!doc.BookmarkMap.TryGetValue(bookmark, out Range r)) return null;
            for (int i = r.StartPos; i < r.EndPos; i++)
            {
                if (r.Story.Cells[i].Tag is NoteData nd) return doc.NoteNumber(nd);
            }
            return null;
        }

        private string BookmarkText(string bookmark)
        {
            Document doc = story.Doc;
            if (!doc.BookmarkMap.TryGetValue(bookmark, out Range r)) return null;
            return doc.PlainText(r.Story, r.StartPos, r.EndPos);
        }

        private void SetResult(string text)
        {
            FieldSpan f = Span();
            if (f.Sep < 0)
            {
                story.Insert(f.End, new List<Glyph> { new Glyph(Story.FieldSep, null, story.FmtAt(f.End)) });
                f = Span();
            }
            Range result = new Range(story, f.Sep + 1, f.End);
            Props fmt = story.FmtAt(f.Sep + 1 < f.End ? f.Sep + 2 : f.Sep + 1);
            result.Replace(text.Select(c => new Glyph(c, null, fmt)).ToList());
        }
    }
}
