// Stands in for Word's Find and Replacement (Microsoft.Office.Interop.Word): no Office runs here.
// Searches the story text for plain text and Word's codes ^d (a whole field), ^13/^p (paragraph
// mark), ^2 (note reference), ^f/^e (footnote/endnote mark), ^1/^g (picture), ^t (tab), ^^.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;

namespace Microsoft.Office.Interop.Word
{
    public class Find
    {
        private readonly Range owner;
        private Story lastStory;
        private int lastStart = -1;
        private int lastEnd = -1;

        internal Find(Range owner)
        {
            this.owner = owner;
        }

        public string Text { get; set; } = "";

        public bool Forward { get; set; } = true;

        public WdFindWrap Wrap { get; set; } = WdFindWrap.wdFindStop;

        public bool MatchWildcards { get; set; }

        public bool MatchByte { get; set; }

        public Replacement Replacement { get; } = new Replacement();

        // The stand-in keeps no formatting to search for.
        public void ClearFormatting()
        {
        }

        private static bool Given(object o)
        {
            return o != null && !(o is Missing);
        }

        /// <summary>
        /// Only FindText, MatchCase, Forward, Wrap, ReplaceWith and Replace take effect here.
        /// MatchWholeWord, MatchWildcards, MatchSoundsLike, MatchAllWordForms and Format are
        /// ignored, as are the MatchWildcards and MatchByte properties, all of which Word honours.
        /// </summary>
        public bool Execute(object FindText = null, object MatchCase = null, object MatchWholeWord = null,
            object MatchWildcards = null, object MatchSoundsLike = null, object MatchAllWordForms = null,
            object Forward = null, object Wrap = null, object Format = null, object ReplaceWith = null,
            object Replace = null)
        {
            string pattern = Given(FindText) ? Convert.ToString(FindText, CultureInfo.InvariantCulture) : Text;
            bool forward = Given(Forward) ? Convert.ToBoolean(Forward) : this.Forward;
            WdFindWrap wrap = Given(Wrap) ? (WdFindWrap)Convert.ToInt32(Wrap) : this.Wrap;
            bool matchCase = Given(MatchCase) && Convert.ToBoolean(MatchCase);
            WdReplace replace = Given(Replace) ? (WdReplace)Convert.ToInt32(Replace) : WdReplace.wdReplaceNone;
            string with = Given(ReplaceWith) ? Convert.ToString(ReplaceWith, CultureInfo.InvariantCulture) : Replacement.Text;

            List<Token> tokens = Parse(pattern ?? "");
            if (tokens.Count == 0) return false;
            Story s = owner.Story;
            int a;
            int b;
            if (lastStory == s && owner.StartPos == lastStart && owner.EndPos == lastEnd)
            {
                // Executed again on its own match: go on past it.
                a = forward ? owner.EndPos : 0;
                b = forward ? s.Length : owner.StartPos;
            }
            else if (owner.StartPos == owner.EndPos)
            {
                a = forward ? owner.StartPos : 0;
                b = forward ? s.Length : owner.StartPos;
            }
            else
            {
                a = owner.StartPos;
                b = owner.EndPos;
            }
            int[] m = Search(s, tokens, a, b, forward, matchCase);
            // Only wdFindContinue wraps to the start of the story. In this stub wdFindAsk acts
            // like wdFindStop, whereas Word can ask whether to go on searching once it reaches the
            // end.
            if (m == null && wrap == WdFindWrap.wdFindContinue) m = Search(s, tokens, 0, s.Length, forward, matchCase);
            if (m == null) return false;
            owner.SetRange(s, m[0], m[1]);
            if (replace != WdReplace.wdReplaceNone)
            {
                owner.Text = with ?? "";
                if (replace == WdReplace.wdReplaceAll)
                {
                    int end = b + owner.EndPos - m[1];
                    int[] next;
                    while ((next = Search(s, tokens, owner.EndPos, Math.Min(end, s.Length), true, matchCase)) != null)
                    {
                        int before = s.Length;
                        owner.SetRange(s, next[0], next[1]);
                        owner.Text = with ?? "";
                        end += s.Length - before;
                    }
                }
            }
            lastStory = s;
            lastStart = owner.StartPos;
            lastEnd = owner.EndPos;
            return true;
        }

        private enum Kind
        {
            Char,
            Field,
            AnyNote,
            Footnote,
            Endnote,
            Picture
        }

        private struct Token
        {
            internal Kind Kind;
            internal char Ch;
        }

        private static List<Token> Parse(string p)
        {
            List<Token> list = new List<Token>();
            for (int i = 0; i < p.Length; i++)
            {
                if (p[i] != '^' || i + 1 >= p.Length)
                {
                    list.Add(new Token { Kind = Kind.Char, Ch = p[i] });
                    continue;
                }
                char c = p[++i];
                if (char.IsDigit(c))
                {
                    int j = i;
                    while (j < p.Length && char.IsDigit(p[j])) j++;
                    int code = int.Parse(p.Substring(i, j - i), CultureInfo.InvariantCulture);
                    i = j - 1;
                    if (code == 2) list.Add(new Token { Kind = Kind.AnyNote });
                    else if (code == 1) list.Add(new Token { Kind = Kind.Picture });
                    else if (code == 19) list.Add(new Token { Kind = Kind.Field });
                    else list.Add(new Token { Kind = Kind.Char, Ch = (char)code });
                    continue;
                }
                switch (char.ToLowerInvariant(c))
                {
                    case 'd':
                        list.Add(new Token { Kind = Kind.Field });
                        break;
                    case 'p':
                        list.Add(new Token { Kind = Kind.Char, Ch = '\r' });
                        break;
                    case 't':
                        list.Add(new Token { Kind = Kind.Char, Ch = '\t' });
                        break;
                    case 'f':
                        list.Add(new Token { Kind = Kind.Footnote });
                        break;
                    case 'e':
                        list.Add(new Token { Kind = Kind.Endnote });
                        break;
                    case 'g':
                        list.Add(new Token { Kind = Kind.Picture });
                        break;
                    // Codes not handled above match their letter literally in this stub, whereas
                    // Word gives them special meanings. For example, ^l is a manual line break, ^?
                    // is any character and ^# is any digit.
                    default:
                        list.Add(new Token { Kind = Kind.Char, Ch = c });
                        break;
                }
            }
            return list;
        }

        private static bool Matches(Story s, int i, Token t, bool matchCase)
        {
            Glyph g = s.Cells[i];
            switch (t.Kind)
            {
                case Kind.Field:
                    return g.Ch == Story.FieldBegin;
                case Kind.Picture:
                    return g.Ch == Story.PictureChar;
                case Kind.AnyNote:
                    return g.Ch == Story.NoteChar;
                case Kind.Footnote:
                case Kind.Endnote:
                    if (g.Ch != Story.NoteChar) return false;
                    bool endnote = g.Tag is NoteData nd ? nd.Endnote : s.Type == WdStoryType.wdEndnotesStory;
                    return endnote == (t.Kind == Kind.Endnote);
                default:
                    return matchCase ? g.Ch == t.Ch : char.ToUpperInvariant(g.Ch) == char.ToUpperInvariant(t.Ch);
            }
        }

        // A match of ^d alone covers the whole field, from its beginning mark to its end mark.
        private static int[] Search(Story s, List<Token> tokens, int a, int b, bool forward, bool matchCase)
        {
            if (tokens.Count == 1 && tokens[0].Kind == Kind.Field)
            {
                List<FieldSpan> fields = s.Fields().Where(f => f.Begin >= a && f.Begin < b).ToList();
                if (fields.Count == 0) return null;
                FieldSpan hit = forward ? fields.First() : fields.Last();
                return new[] { hit.Begin, hit.End + 1 };
            }
            int n = tokens.Count;
            b = Math.Min(b, s.Length);
            for (int k = 0; k <= b - a - n; k++)
            {
                int i = forward ? a + k : b - n - k;
                bool ok = true;
                for (int j = 0; j < n && ok; j++) ok = Matches(s, i + j, tokens[j], matchCase);
                if (ok) return new[] { i, i + n };
            }
            return null;
        }
    }

    public class Replacement
    {
        public string Text { get; set; } = "";

        public void ClearFormatting()
        {
        }
    }
}
