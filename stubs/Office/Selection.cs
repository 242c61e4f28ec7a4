// Stands in for Word's Selection (Microsoft.Office.Interop.Word): no Office runs here.
// The selection is a range the window keeps; moving it left or right passes over what a reader
// cannot see (a field's code while its result shows, its result while its code shows).
using System;

namespace Microsoft.Office.Interop.Word
{
    public class Selection
    {
        internal readonly Range R;

        internal Selection(Document doc)
        {
            R = new Range(doc.Main, 0, 0);
        }

        internal void SetRange(Story story, int start, int end)
        {
            R.SetRange(story, start, end);
        }

        public Range Range => R.Duplicate;

        public Document Document => R.Document;

        public int Start
        {
            get => R.Start;
            set => R.Start = value;
        }

        public int End
        {
            get => R.End;
            set => R.End = value;
        }

        public WdStoryType StoryType => R.StoryType;

        // A collapsed selection reads as the character after it, as in Word.
        public string Text => R.StartPos == R.EndPos ? (R.StartPos < R.Story.Length ? R.Story.Text.Substring(R.StartPos, 1) : "") : R.Text;

        public ParagraphFormat ParagraphFormat
        {
            get => R.ParagraphFormat;
            set => R.ParagraphFormat = value;
        }

        public Paragraphs Paragraphs => R.Paragraphs;

        public Footnotes Footnotes => R.Footnotes;

        public Endnotes Endnotes => R.Endnotes;

        public InlineShapes InlineShapes => R.InlineShapes;

        public ShapeRange ShapeRange => new ShapeRange();

        public Cells Cells => R.Cells;

        public Sections Sections => R.Sections;

        public Style Style
        {
            get
            {
                string name = R.Story.ParaAt(R.StartPos).Get("Style", "Normal");
                return R.Document.Styles[name];
            }
        }

        public string WordOpenXML => R.WordOpenXML;

        public void InsertXML(string XML, object Transform = null)
        {
            R.InsertXML(XML, Transform);
        }

        public void Collapse(object Direction = null)
        {
            R.Collapse(Direction);
        }

        public int Delete(object Unit = null, object Count = null)
        {
            return R.Delete(Unit, Count);
        }

        public Range Next(object Unit = null, object Count = null)
        {
            return R.Next(Unit, Count);
        }

        public Range Previous(object Unit = null, object Count = null)
        {
            return R.Previous(Unit, Count);
        }

        public int MoveLeft(object Unit = null, object Count = null, object Extend = null)
        {
            return Math.Abs(MoveSide(Unit, -Range.CountOf(Count), Extend));
        }

        public int MoveRight(object Unit = null, object Count = null, object Extend = null)
        {
            return MoveSide(Unit, Range.CountOf(Count), Extend);
        }

        private int MoveSide(object unit, int count, object extend)
        {
            bool ext = extend != null && !(extend is System.Reflection.Missing) && Convert.ToInt32(extend) == 1;
            int moved = 0;
            if (!ext && R.StartPos != R.EndPos && count != 0)
            {
                // Collapsing a selection that is not collapsed counts as one move.
                R.Collapse(count > 0 ? WdCollapseDirection.wdCollapseEnd : WdCollapseDirection.wdCollapseStart);
                moved = Math.Sign(count);
                count -= moved;
            }
            int pos = count > 0 ? R.EndPos : R.StartPos;
            int target;
            int steps;
            if (Range.UnitOf(unit) == WdUnits.wdCharacter)
            {
                target = StepVisible(pos, count, out steps);
            }
            else
            {
                // Other units go to Range.Step, which counts wdWord or wdSentence as single
                // characters and, unlike the character case, does not pass over hidden field text.
                target = R.Step(pos, Range.UnitOf(unit), count, out steps);
            }
            // Word moves the selection's active end, so a selection extended to the right shrinks
            // again on MoveLeft; in this stub a move right always sets End and a move left always
            // sets Start.
            if (ext)
            {
                if (count > 0) R.End = target;
                else R.Start = target;
            }
            else
            {
                R.SetRange(R.Story, target, target);
            }
            return moved + steps;
        }

        private int StepVisible(int pos, int count, out int steps)
        {
            bool[] hidden = R.Story.Hidden();
            // The caret cannot pass a story's last paragraph mark.
            int len = hidden.Length > 0 && R.Story.Cells[hidden.Length - 1].Ch == Story.ParaChar ? hidden.Length - 1 : hidden.Length;
            steps = 0;
            while (count > 0)
            {
                while (pos < len && hidden[pos]) pos++;
                if (pos >= len) break;
                pos++;
                count--;
                steps++;
            }
            while (count < 0)
            {
                while (pos > 0 && hidden[pos - 1]) pos--;
                if (pos == 0) break;
                pos--;
                count++;
                steps--;
            }
            return pos;
        }
    }

    // Floating shapes: the stand-in documents hold none.
    public class ShapeRange
    {
        public int Count => 0;
    }
}
