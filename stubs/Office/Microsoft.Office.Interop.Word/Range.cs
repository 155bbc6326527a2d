// Stands in for Office (Word): a stretch of a document's or a table cell's text, and the class behind it.
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("461F9E21-C804-4B63-98F3-1CB4D9E9155F")]
    public interface Range
    {
        /// <summary>The text; set, it takes the place of the range's text, and the range spans the new text.</summary>
        string Text { get; set; }

        int Start { get; set; }
        int End { get; set; }
        void InsertAfter(string Text);
        void InsertBefore(string Text);

        /// <summary>Information[type]: where the range is on its page, in points; the stand-in lays out no pages,
        /// so text starts at the top left.</summary>
        InformationIndexer Information { get; }

        /// <summary>The floating shapes anchored in the range; the stand-in's documents hold none.</summary>
        ShapeRange ShapeRange { get; }

        /// <summary>The pictures in the range; a table cell's text holds none.</summary>
        InlineShapes InlineShapes { get; }

        /// <summary>True when the range spans the same characters of the same text.</summary>
        bool IsEqual(Range Range);

        /// <summary>The paragraphs the range touches, each whole.</summary>
        Paragraphs Paragraphs { get; }

        Fields Fields { get; }

        /// <summary>The text frames in the range; the stand-in's documents hold none.</summary>
        Frames Frames { get; }

        /// <summary>The document's tables put within the range; a table cell's text holds none.</summary>
        Tables Tables { get; }

        /// <summary>The table cells of the range: the stand-in's ranges of a document's text are in none.</summary>
        dynamic Cells { get; }

        Document Document { get; }

        /// <summary>The length of the range's story (the whole text with its mark).</summary>
        int StoryLength { get; }

        void SetRange(int Start, int End);

        /// <summary>Makes the range the document's selection.</summary>
        void Select();

        /// <summary>The font of the range's text (the stand-in keeps it per range object, a cell's with its cell).</summary>
        Font Font { get; }

        int Bold { get; set; }
        int Italic { get; set; }
        WdUnderline Underline { get; set; }

        /// <summary>The paragraphs' format (kept as the font is).</summary>
        ParagraphFormat ParagraphFormat { get; }

        /// <summary>Puts the picture on the clipboard (one Excel copied), of its size, at the start of the range;
        /// the stand-in pastes nothing else.</summary>
        void Paste();
    }

    /// <summary>
    /// A range over a text that ends in a mark Word keeps: a document's last paragraph mark ("\r"), a
    /// cell's end-of-cell mark ("\r\a"). Reading gives the mark; writing never removes it.
    /// </summary>
    public class RangeClass : Range
    {
        private readonly StringBuilder _content;
        private readonly string _endMark;
        private readonly DocumentClass _document;
        private readonly TextFormat _format;
        private int _start, _end;

        internal RangeClass(StringBuilder content, string endMark, int start, int end, DocumentClass document = null, TextFormat format = null)
        {
            _document = document;
            _format = format ?? new TextFormat();
            if (start < 0 || end < start || end > content.Length + endMark.Length)
                throw new COMException("The range " + start + " to " + end + " is outside the text.");
            _content = content;
            _endMark = endMark;
            _start = start;
            _end = end;
        }

        private string All => _content + _endMark;

        public Paragraphs Paragraphs
        {
            get
            {
                var all = All;
                var paragraphs = new System.Collections.Generic.List<Paragraph>();
                int start = _start == 0 ? 0 : all.LastIndexOf('\r', _start - 1) + 1;
                do
                {
                    int mark = all.IndexOf('\r', start);
                    int end = mark < 0 ? all.Length : mark + 1;
                    paragraphs.Add(new ParagraphClass(new RangeClass(_content, _endMark, start, end, _document)));
                    start = end;
                } while (start < _end && start < all.Length);
                return new ParagraphsClass(paragraphs);
            }
        }

        public Fields Fields => new FieldsClass();
        public Frames Frames => new FramesClass();
        public Tables Tables => new TablesClass(_document == null ? new System.Collections.Generic.List<TableClass>() : ((TablesClass)_document.Tables).Within(_start, _end));
        public dynamic Cells => throw new COMException("The range is not in a table.");
        public Document Document => _document ?? throw new COMException("This range belongs to no document.");
        public int StoryLength => All.Length;

        public void SetRange(int Start, int End)
        {
            if (Start < 0 || End < Start || End > All.Length)
                throw new COMException("The range " + Start + " to " + End + " is outside the text.");
            _start = Start;
            _end = End;
        }

        public void Select()
        {
            if (_document == null)
                throw new COMException("This range belongs to no document.");
            _document.Window.SelectionObject.SetRange(_start, Math.Min(_end, _document.Text.Length));
        }

        public Font Font => _format.Font;
        public int Bold { get => _format.Bold; set => _format.Bold = value; }
        public int Italic { get => _format.Italic; set => _format.Italic = value; }
        public WdUnderline Underline { get => _format.Underline; set => _format.Underline = value; }
        public ParagraphFormat ParagraphFormat => _format.ParagraphFormat;

        public string Text
        {
            get => All.Substring(_start, _end - _start);
            set
            {
                string text = value ?? "";
                int start = Math.Min(_start, _content.Length), end = Math.Min(_end, _content.Length);
                _content.Remove(start, end - start).Insert(start, text);
                _start = start;
                _end = start + text.Length;
            }
        }

        public int Start
        {
            get => _start;
            set => _start = Math.Max(0, Math.Min(value, _end));
        }

        public int End
        {
            get => _end;
            set => _end = Math.Max(_start, Math.Min(value, All.Length));
        }

        public InformationIndexer Information => new InformationIndexer();

        public InlineShapes InlineShapes => new InlineShapesClass(_document, _start, _end);

        public void Paste()
        {
            if (_document == null)
                throw new COMException("A picture can't be pasted here.");
            var picture = Microsoft.Office.Core.PictureClipboard.Pasted() ?? throw new COMException("The clipboard holds no picture to paste.");
            _document.Pictures.Add(new InlineShapeClass(_document, _start, picture.Width, picture.Height, "Picture"));
        }

        public ShapeRange ShapeRange => throw new COMException("The range holds no shapes.");

        public bool IsEqual(Range Range) => Range is RangeClass other && ReferenceEquals(other._content, _content) && other.Start == Start && other.End == End;

        public void InsertAfter(string Text)
        {
            int at = Math.Min(_end, _content.Length);
            _content.Insert(at, Text ?? "");
            _end = at + (Text ?? "").Length;
        }

        public void InsertBefore(string Text)
        {
            _content.Insert(Math.Min(_start, _content.Length), Text ?? "");
            _end += (Text ?? "").Length;
        }
    }

    /// <summary>The font and paragraph format of a range's text.</summary>
    internal class TextFormat
    {
        internal readonly FontClass Font = new FontClass();
        internal int Bold, Italic;
        internal WdUnderline Underline;
        internal readonly ParagraphFormatClass ParagraphFormat = new ParagraphFormatClass();
    }

    /// <summary>Range.Information[type], a property that takes an argument.</summary>
    public class InformationIndexer
    {
        public dynamic this[WdInformation Type] => 0f;
    }
}
