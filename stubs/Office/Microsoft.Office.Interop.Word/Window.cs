// Stands in for Office (Word): a window on a document and its selection, and the classes behind them. The
// stand-in has one window a document; its selection is an insertion point until a range is selected.
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("3773D4AA-317E-483B-BCE0-D4F595961E0F")]
    public interface Window
    {
        /// <summary>"Name - Word".</summary>
        string Caption { get; set; }

        Document Document { get; }
        Selection Selection { get; }

        /// <summary>The window's view (Type, Zoom.Percentage, ...), as a property bag.</summary>
        dynamic View { get; }

        Pane ActivePane { get; }

        /// <summary>Where the range shows on the screen, in pixels; the stand-in shows no windows, so no range is
        /// on the screen and this fails, as Word does for a range out of view.</summary>
        void GetPoint(out int ScreenPixelsLeft, out int ScreenPixelsTop, out int ScreenPixelsWidth, out int ScreenPixelsHeight, object obj);

        /// <summary>The range at a point of the screen; none (null) in the stand-in, whose windows are not shown.</summary>
        dynamic RangeFromPoint(int x, int y);

        bool Visible { get; set; }
    }

    [ComImport, Guid("06B48773-7E6A-436E-AC74-4198D51FF1BF")]
    public interface Pane
    {
        /// <summary>The pane's view, the window's.</summary>
        dynamic View { get; }
    }

    [ComImport, Guid("CB31504E-5C29-4FE4-9C70-25BFC94CEDD8")]
    public interface Windows : IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        Window this[object Index] { get; }
    }

    [ComImport, Guid("142422AF-7E9F-4DA1-9E81-658815D89ECF")]
    public interface Selection
    {
        int Start { get; set; }
        int End { get; set; }
        WdSelectionType Type { get; }
        Range Range { get; }
        Document Document { get; }
        InlineShapes InlineShapes { get; }
        ShapeRange ShapeRange { get; }

        /// <summary>Selects from Start to End of the document's text.</summary>
        void SetRange(int Start, int End);

        /// <summary>The tables in the selection.</summary>
        Tables Tables { get; }

        /// <summary>The selection's font, shading and borders (the stand-in keeps them with the selection).</summary>
        Font Font { get; }
        Shading Shading { get; }
        Borders Borders { get; }
    }

    public class WindowClass : Window, Pane
    {
        private readonly DocumentClass _document;

        internal WindowClass(DocumentClass document)
        {
            _document = document;
            SelectionObject = new SelectionClass(document);
            View.Type = WdViewType.wdPrintView;
            View.Zoom.Percentage = 100;
        }

        internal SelectionClass SelectionObject { get; }

        public string Caption { get; set; }
        public Document Document => _document;
        public Selection Selection => SelectionObject;
        public dynamic View { get; } = new FormatBag();
        public Pane ActivePane => this;

        public void GetPoint(out int ScreenPixelsLeft, out int ScreenPixelsTop, out int ScreenPixelsWidth, out int ScreenPixelsHeight, object obj)
        {
            throw new COMException("The range is not on the screen.");
        }

        public dynamic RangeFromPoint(int x, int y) => null;

        public bool Visible { get; set; } = true;
    }

    public class WindowsClass : Windows
    {
        private readonly WindowClass[] _windows;

        internal WindowsClass(WindowClass[] windows)
        {
            _windows = windows;
        }

        public int Count => _windows.Length;

        [IndexerName("_Default")]
        public Window this[object Index] => Index is int position && position >= 1 && position <= _windows.Length ? _windows[position - 1] : throw new COMException("No window " + Index + ".");

        public IEnumerator GetEnumerator() => _windows.GetEnumerator();
    }

    public class SelectionClass : Selection
    {
        private readonly DocumentClass _document;

        internal SelectionClass(DocumentClass document)
        {
            _document = document;
        }

        public int Start { get; set; }
        public int End { get; set; }
        public WdSelectionType Type => Start == End ? WdSelectionType.wdSelectionIP : WdSelectionType.wdSelectionNormal;
        public Range Range
        {
            get
            {
                object start = Start, end = End;
                return _document.Range(ref start, ref end);
            }
        }
        public Document Document => _document;
        public InlineShapes InlineShapes => new InlineShapesClass(_document, Start, End);
        public ShapeRange ShapeRange => throw new COMException("Nothing floating is selected.");
        public Tables Tables => Range.Tables;
        public Font Font { get; } = new FontClass();
        public Shading Shading { get; } = new ShadingClass();
        public Borders Borders { get; } = new BordersClass();

        public void SetRange(int Start, int End)
        {
            if (Start < 0 || End < Start || End > _document.Text.Length)
                throw new COMException("The range is outside the document.");
            this.Start = Start;
            this.End = End;
        }
    }

    /// <summary>The pictures of a document between two character positions; a table cell's text holds none.</summary>
    public class InlineShapesClass : InlineShapes
    {
        private readonly DocumentClass _document;
        private readonly int _start, _end;

        internal InlineShapesClass(DocumentClass document, int start, int end)
        {
            _document = document;
            _start = start;
            _end = end;
        }

        private InlineShapeClass[] Shapes => _document?.Pictures.FindAll(p => p.Position >= _start && p.Position <= _end).ToArray() ?? new InlineShapeClass[0];

        public int Count => Shapes.Length;

        [IndexerName("_Default")]
        public InlineShape this[int Index] => Index >= 1 && Index <= Count ? Shapes[Index - 1] : throw new COMException("No inline shape " + Index + ".");

        public IEnumerator GetEnumerator() => Shapes.GetEnumerator();

        /// <summary>Puts the picture of the file at the start of the range (the given one, else these
        /// shapes'); the stand-in keeps the file's name, linked or not, and draws nothing.</summary>
        public InlineShape AddPicture(string FileName, [Optional] object LinkToFile, [Optional] object SaveWithDocument, [Optional] object Range)
        {
            if (_document == null)
                throw new COMException("A picture can't be put here.");
            if (!System.IO.File.Exists(FileName))
                throw new COMException("Word can't find the file " + FileName + ".");
            var picture = new InlineShapeClass(_document, Range is Range at ? at.Start : _start, FileName);
            _document.Pictures.Add(picture);
            return picture;
        }

        public InlineShape AddOLEObject([Optional] object ClassType, [Optional] object FileName, [Optional] object LinkToFile, [Optional] object DisplayAsIcon,
            [Optional] object IconFileName, [Optional] object IconIndex, [Optional] object IconLabel, [Optional] object Range)
        {
            if (_document == null)
                throw new COMException("An object can't be put here.");
            var format = new OLEFormatClass(ClassType as string, System.Convert.ToString(FileName));
            var shape = new InlineShapeClass(_document, Range is Range at ? at.Start : _start, 288, 144, "Object") { OLEObject = format };
            _document.Pictures.Add(shape);
            return shape;
        }
    }
}
