// Stands in for Office (PowerPoint): a range of the text of a text frame, and the class behind it: PowerPoint's
// view of the frame's text (office's TextStore). A range counts and enumerates its characters; Runs(...) and
// Paragraphs(...) give a range that counts its runs or paragraphs and enumerates them.
using System;
using System.Collections;
using System.Linq;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("CF068D8C-0996-48FE-9A2B-B65A04C2B724")]
    public interface TextRange : IEnumerable
    {
        string Text { get; set; }

        /// <summary>The 1-based position of the range's first character.</summary>
        int Start { get; }

        int Length { get; }
        int Count { get; }
        float BoundLeft { get; }
        float BoundTop { get; }
        float BoundWidth { get; }
        float BoundHeight { get; }
        Font Font { get; }
        ParagraphFormat ParagraphFormat { get; }

        /// <summary>The runs from the 1-based Start, Length of them; -1 for all.</summary>
        TextRange Runs(int Start = -1, int Length = -1);

        /// <summary>The paragraphs from the 1-based Start, Length of them; -1 for all.</summary>
        TextRange Paragraphs(int Start = -1, int Length = -1);

        /// <summary>Characters from Start (1-based) for Length; -1 means from the first, or to the end.</summary>
        TextRange Characters(int Start = -1, int Length = -1);

        /// <summary>The range without the spaces and line breaks it starts or ends with.</summary>
        TextRange TrimText();

        /// <summary>The text frame that holds the text.</summary>
        dynamic Parent { get; }

        /// <summary>The stand-in's windows select shapes and slides, not text: this refuses.</summary>
        void Select();

        /// <summary>Removes the text.</summary>
        void Delete();

        /// <summary>The indent level (1 to 9) of the range's first paragraph; set on all of its paragraphs.</summary>
        int IndentLevel { get; set; }

        /// <summary>Changes the letters' case, each character keeping its font.</summary>
        void ChangeCase(PpChangeCase Type);

        /// <summary>Adds the text after the range; the added text, as a range.</summary>
        TextRange InsertAfter(string NewText = "");

        /// <summary>Replaces the first FindWhat after the 0-based After with ReplaceWhat; the replaced text as a
        /// range, or null when FindWhat is not there.</summary>
        TextRange Replace(string FindWhat, string ReplaceWhat, int After = 0, MsoTriState MatchCase = MsoTriState.msoFalse,
            MsoTriState WholeWords = MsoTriState.msoFalse);
    }

    public class TextRangeClass : TextRange
    {
        private readonly TextRange2Class _range;

        /// <summary>A range of text from the 0-based start.</summary>
        public TextRangeClass(TextStore store, int start, int length) : this(new TextRange2Class(store, start, length))
        {
        }

        private TextRangeClass(TextRange2Class range)
        {
            _range = range;
        }

        public string Text
        {
            get => _range.Text;
            set => _range.Text = value;
        }

        public int Start => _range.Start;
        public int Length => _range.Length;
        public int Count => _range.Count;
        public float BoundLeft => _range.BoundLeft;
        public float BoundTop => _range.BoundTop;
        public float BoundWidth => _range.BoundWidth;
        public float BoundHeight => _range.BoundHeight;
        public Font Font => new FontClass((Font2Class)_range.Font);
        public ParagraphFormat ParagraphFormat => new ParagraphFormatClass((ParagraphFormat2Class)_range.ParagraphFormat);

        public TextRange Runs(int Start = -1, int Length = -1) => new TextRangeClass((TextRange2Class)_range.get_Runs(Start, Length)) { Parent = Parent };

        public TextRange Paragraphs(int Start = -1, int Length = -1) => new TextRangeClass((TextRange2Class)_range[Start, Length]) { Parent = Parent };

        public TextRange Characters(int Start = -1, int Length = -1) => new TextRangeClass(_range.Characters(Start, Length)) { Parent = Parent };

        public TextRange TrimText()
        {
            var text = Text ?? "";
            var start = text.Length - text.TrimStart().Length;
            var length = text.Trim().Length;
            return length == 0 ? Characters(1, 0) : Characters(start + 1, length);
        }

        public dynamic Parent { get; internal set; }

        public void Select()
        {
            throw new COMException("The stand-in's windows select no text.");
        }

        public void Delete()
        {
            _range.Text = "";
        }

        public int IndentLevel
        {
            get => _range.ParagraphFormat.IndentLevel;
            set => _range.ParagraphFormat.IndentLevel = value;
        }

        public void ChangeCase(PpChangeCase Type)
        {
            string text = Text;
            var culture = System.Globalization.CultureInfo.CurrentCulture;
            for (int i = 0; i < text.Length; i++)
            {
                bool first = i == 0 || char.IsWhiteSpace(text[i - 1]);
                bool sentence = i == 0 || text.Substring(0, i).TrimEnd().EndsWith(".") || text[i - 1] == '\r';
                char changed;
                switch (Type)
                {
                    case PpChangeCase.ppCaseUpper: changed = char.ToUpper(text[i], culture); break;
                    case PpChangeCase.ppCaseLower: changed = char.ToLower(text[i], culture); break;
                    case PpChangeCase.ppCaseTitle: changed = first ? char.ToUpper(text[i], culture) : char.ToLower(text[i], culture); break;
                    case PpChangeCase.ppCaseSentence: changed = sentence ? char.ToUpper(text[i], culture) : char.ToLower(text[i], culture); break;
                    default: changed = char.IsUpper(text[i]) ? char.ToLower(text[i], culture) : char.ToUpper(text[i], culture); break;
                }
                if (changed != text[i])
                    _range.Characters(i + 1, 1).Text = changed.ToString();
            }
        }

        public TextRange InsertAfter(string NewText = "")
        {
            var added = _range.Characters(_range.Length + 1, 0);
            added.Text = NewText ?? "";
            return new TextRangeClass(added) { Parent = Parent };
        }

        public TextRange Replace(string FindWhat, string ReplaceWhat, int After = 0, MsoTriState MatchCase = MsoTriState.msoFalse,
            MsoTriState WholeWords = MsoTriState.msoFalse)
        {
            if (string.IsNullOrEmpty(FindWhat))
                return null;
            string text = Text;
            var comparison = MatchCase == MsoTriState.msoTrue ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            for (int at = text.IndexOf(FindWhat, Math.Max(0, Math.Min(After, text.Length)), comparison); at >= 0; at = text.IndexOf(FindWhat, at + 1, comparison))
            {
                bool whole = (at == 0 || !char.IsLetterOrDigit(text[at - 1])) && (at + FindWhat.Length == text.Length || !char.IsLetterOrDigit(text[at + FindWhat.Length]));
                if (WholeWords == MsoTriState.msoTrue && !whole)
                    continue;
                var found = _range.Characters(at + 1, FindWhat.Length);
                found.Text = ReplaceWhat ?? "";
                return new TextRangeClass(found) { Parent = Parent };
            }
            return null;
        }

        public IEnumerator GetEnumerator()
        {
            return _range.Cast<TextRange2Class>().Select(r => (TextRange)new TextRangeClass(r)).ToList().GetEnumerator();
        }
    }
}
