// Stands in for Office (PowerPoint): the text of a text frame or a part of it, and the class behind it.
// A part (Characters) shares its frame's text; formats are property bags.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("CF068D8C-0996-48FE-9A2B-B65A04C2B724")]
    public interface TextRange : IEnumerable
    {
        string Text { get; set; }

        /// <summary>1-based position of the first character in the frame's text.</summary>
        int Start { get; }
        int Length { get; }
        int Count { get; }

        /// <summary>The box of the shape that holds the text.</summary>
        float BoundLeft { get; }
        float BoundTop { get; }
        float BoundWidth { get; }
        float BoundHeight { get; }

        dynamic Font { get; }
        dynamic ParagraphFormat { get; }

        /// <summary>Characters from Start (1-based) for Length; -1 means from the first, or to the end.</summary>
        TextRange Characters(int Start = -1, int Length = -1);
    }

    public class TextRangeClass : TextRange
    {
        private readonly TextRangeClass _frameText;
        private readonly ShapeClass _shape;
        private readonly int _start;
        private readonly int _length;
        private string _text = "";

        internal TextRangeClass(ShapeClass shape = null)
        {
            _shape = shape;
        }

        private TextRangeClass(TextRangeClass frameText, int start, int length)
        {
            _frameText = frameText;
            _shape = frameText._shape;
            _start = start;
            _length = length;
        }

        public string Text
        {
            get => _frameText == null ? _text : _frameText.Text.Substring(_start - 1, System.Math.Min(_length, System.Math.Max(0, _frameText.Text.Length - _start + 1)));
            set
            {
                if (_frameText == null)
                {
                    _text = value ?? "";
                    return;
                }
                var whole = _frameText.Text;
                _frameText.Text = whole.Substring(0, _start - 1) + (value ?? "") + whole.Substring(System.Math.Min(whole.Length, _start - 1 + _length));
            }
        }

        public int Start => _frameText == null ? 1 : _start;
        public int Length => Text.Length;
        public int Count => Text.Length;
        public float BoundLeft => _shape?.Left ?? 0;
        public float BoundTop => _shape?.Top ?? 0;
        public float BoundWidth => _shape?.Width ?? 0;
        public float BoundHeight => _shape?.Height ?? 0;
        public dynamic Font { get; } = new FormatBag();
        public dynamic ParagraphFormat { get; } = new FormatBag();

        public TextRange Characters(int Start = -1, int Length = -1)
        {
            var frame = _frameText ?? this;
            int first = (Start < 1 ? 1 : Start) + (this.Start - 1);
            int available = this.Start - 1 + Count - first + 1;
            int length = Length < 0 ? available : System.Math.Min(Length, available);
            return new TextRangeClass(frame, first, System.Math.Max(0, length));
        }

        /// <summary>One text range a character.</summary>
        public IEnumerator GetEnumerator()
        {
            var characters = new List<TextRange>();
            for (int i = 1; i <= Count; i++)
                characters.Add(Characters(i, 1));
            return characters.GetEnumerator();
        }
    }
}
