// Stands in for Office: the text of a text frame, as PowerPoint keeps it: its characters, the font of each
// character and the format of each paragraph. TextRange2 and PowerPoint's TextRange are views on it; runs are
// the longest stretches whose characters share one font, paragraphs end at "\r".
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Microsoft.Office.Core
{
    public class TextStore
    {
        private readonly StringBuilder _text = new StringBuilder();
        private readonly List<FontState> _fonts = new List<FontState>();
        private readonly List<ParagraphState> _paragraphs = new List<ParagraphState> { new ParagraphState() };

        /// <summary>The font of text typed into an empty frame.</summary>
        public FontState DefaultFont { get; set; } = new FontState();

        /// <summary>Where the frame's text starts on the slide (left and top), for the bounds of a range.</summary>
        public Func<float[]> Origin { get; set; } = () => new float[] { 0, 0 };

        /// <summary>The RGB value of a theme colour, from the presentation the text belongs to.</summary>
        public Func<MsoThemeColorIndex, int?> Theme { get; set; }

        public string Text => _text.ToString();

        public int Length => _text.Length;

        /// <summary>Puts text in place of Length characters from the 0-based Start; the new characters take the
        /// font of the first character replaced, or of the one before, and new paragraphs the format of the one
        /// they break.</summary>
        public void Replace(int start, int length, string text)
        {
            text = (text ?? "").Replace("\r\n", "\r").Replace('\n', '\r');
            start = Math.Max(0, Math.Min(start, _text.Length));
            length = Math.Max(0, Math.Min(length, _text.Length - start));
            FontState font = start < _fonts.Count ? _fonts[start] : start > 0 ? _fonts[start - 1] : DefaultFont;
            int paragraph = ParagraphIndexAt(start);
            int removedBreaks = _text.ToString(start, length).Count(c => c == '\r');
            int addedBreaks = text.Count(c => c == '\r');
            _text.Remove(start, length).Insert(start, text);
            _fonts.RemoveRange(start, length);
            _fonts.InsertRange(start, Enumerable.Repeat(font, text.Length));
            if (removedBreaks > 0)
                _paragraphs.RemoveRange(paragraph + 1, removedBreaks);
            for (int i = 0; i < addedBreaks; i++)
                _paragraphs.Insert(paragraph + 1, _paragraphs[paragraph].Clone());
        }

        public FontState FontAt(int index)
        {
            return index < _fonts.Count ? _fonts[index] : _fonts.Count > 0 ? _fonts[_fonts.Count - 1] : DefaultFont;
        }

        /// <summary>Changes the font of the characters from the 0-based Start (of an empty text, the default font).</summary>
        public void SetFont(int start, int length, Action<FontState> change)
        {
            if (_fonts.Count == 0)
            {
                var font = DefaultFont.Clone();
                change(font);
                DefaultFont = font;
                return;
            }
            var changed = new Dictionary<FontState, FontState>();
            for (int i = start; i < start + length && i < _fonts.Count; i++)
            {
                if (!changed.TryGetValue(_fonts[i], out var font))
                {
                    font = _fonts[i].Clone();
                    change(font);
                    changed[_fonts[i]] = font;
                }
                _fonts[i] = font;
            }
        }

        public int ParagraphCount => _paragraphs.Count;

        public ParagraphState Paragraph(int index) => _paragraphs[index];

        public int ParagraphIndexAt(int position)
        {
            int paragraph = 0;
            for (int i = 0; i < position && i < _text.Length; i++)
                if (_text[i] == '\r')
                    paragraph++;
            return paragraph;
        }

        /// <summary>The paragraphs that a range touches, each as its 0-based start and length (with its "\r").</summary>
        public List<int[]> Paragraphs(int start, int length)
        {
            var result = new List<int[]>();
            int begin = 0;
            for (int i = 0; i <= _text.Length; i++)
            {
                if (i == _text.Length || _text[i] == '\r')
                {
                    int end = i < _text.Length ? i + 1 : i;
                    if (end > start && begin < start + length || begin == start && length == 0 || _text.Length == 0)
                        result.Add(new[] { begin, end - begin });
                    begin = i + 1;
                }
            }
            return result;
        }

        /// <summary>The runs within a range: the longest stretches of characters with equal fonts.</summary>
        public List<int[]> Runs(int start, int length)
        {
            var result = new List<int[]>();
            int end = Math.Min(start + length, _text.Length);
            for (int i = start; i < end;)
            {
                int j = i + 1;
                while (j < end && _fonts[j].SameAs(_fonts[i]) && _text[j - 1] != '\r')
                    j++;
                result.Add(new[] { i, j - i });
                i = j;
            }
            return result;
        }

        /// <summary>The box of a range laid out line by line from the frame's origin: a line is as high as 1.2
        /// times its largest font, a character half its font size wide.</summary>
        public float[] Bounds(int start, int length)
        {
            float[] origin = Origin();
            float top = origin[1], lineTop = origin[1];
            float left = float.MaxValue, right = float.MinValue, first = float.NaN, last = lineTop;
            int begin = 0;
            for (int i = 0; i <= _text.Length; i++)
            {
                if (i < _text.Length && _text[i] != '\r')
                    continue;
                float size = DefaultFont.Size;
                for (int k = begin; k < i; k++)
                    size = k == begin ? _fonts[k].Size : Math.Max(size, _fonts[k].Size);
                float height = size * 1.2f;
                float x = origin[0];
                for (int k = begin; k <= i && k < _text.Length; k++)
                {
                    float width = _text[k] == '\r' ? 0 : _fonts[k].Size / 2;
                    if (k >= start && k < start + length)
                    {
                        left = Math.Min(left, x);
                        right = Math.Max(right, x + width);
                        if (float.IsNaN(first)) first = lineTop;
                        last = lineTop + height;
                    }
                    x += width;
                }
                lineTop += height;
                begin = i + 1;
            }
            if (float.IsNaN(first))
                return new float[] { origin[0], top, 0, 0 };
            return new float[] { left, first, right - left, last - first };
        }
    }

    /// <summary>The font of a character. Characters share one FontState until one of them changes.</summary>
    public class FontState
    {
        public string Name = "Calibri";
        public string NameFarEast = "";
        public string NameComplexScript = "";
        public float Size = 18;
        public bool Bold, Italic, Subscript, Superscript, StrikeThrough, DoubleStrikeThrough, Allcaps, Smallcaps, Embedded;
        public MsoTextUnderlineType Underline = MsoTextUnderlineType.msoNoUnderline;
        public int Rgb;
        public MsoThemeColorIndex ThemeColor = MsoThemeColorIndex.msoThemeColorText1;
        public MsoLanguageID LanguageID = MsoLanguageID.msoLanguageIDNone;
        public ColorFormatClass Highlight, UnderlineColor;
        public GlowFormatClass Glow;
        public ShadowFormatClass Shadow;

        public FontState Clone() => (FontState)MemberwiseClone();

        public bool SameAs(FontState other) => ReferenceEquals(this, other) || other != null
            && Name == other.Name && NameFarEast == other.NameFarEast && NameComplexScript == other.NameComplexScript
            && Size == other.Size && Bold == other.Bold && Italic == other.Italic && Subscript == other.Subscript
            && Superscript == other.Superscript && StrikeThrough == other.StrikeThrough
            && DoubleStrikeThrough == other.DoubleStrikeThrough && Allcaps == other.Allcaps && Smallcaps == other.Smallcaps
            && Embedded == other.Embedded && Underline == other.Underline && Rgb == other.Rgb && ThemeColor == other.ThemeColor
            && LanguageID == other.LanguageID;
    }

    /// <summary>The format of a paragraph.</summary>
    public class ParagraphState
    {
        public MsoParagraphAlignment Alignment = MsoParagraphAlignment.msoAlignLeft;
        public MsoBaselineAlignment BaselineAlignment = MsoBaselineAlignment.msoBaselineAlignAuto;
        public MsoTextDirection TextDirection = MsoTextDirection.msoTextDirectionLeftToRight;
        public int IndentLevel = 1;
        public float FirstLineIndent, LeftIndent, RightIndent, SpaceBefore, SpaceAfter, SpaceWithin = 1;
        public bool LineRuleBefore = true, LineRuleAfter = true, LineRuleWithin = true, WordWrap = true, HangingPunctuation = true, FarEastLineBreak = true;
        public BulletFormat2Class Bullet = new BulletFormat2Class();

        public ParagraphState Clone()
        {
            var copy = (ParagraphState)MemberwiseClone();
            copy.Bullet = Bullet.Clone();
            return copy;
        }
    }
}
