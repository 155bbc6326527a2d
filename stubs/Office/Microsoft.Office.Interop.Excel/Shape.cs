// Stands in for Office (Excel): a drawing object on a sheet, and the class behind it. The stand-in
// draws none: a shape keeps its kind, the cell it stands on and its size; a chart object's shape holds its chart.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("A3E6816B-B36F-4FED-ADEA-DC2883DD607B")]
    public interface Shape
    {
        int ID { get; }
        int ZOrderPosition { get; }
        string Name { get; set; }
        Microsoft.Office.Core.MsoShapeType Type { get; }

        /// <summary>The shapes of a group.</summary>
        dynamic GroupItems { get; }

        /// <summary>The cell under the shape's top left corner.</summary>
        Range TopLeftCell { get; }

        float Width { get; set; }
        float Height { get; set; }
        float Top { get; set; }
        float Left { get; set; }

        /// <summary>The stand-in's shapes are pictures and charts: no autoshape, no OLE object, no text.</summary>
        Microsoft.Office.Core.MsoAutoShapeType AutoShapeType { get; }
        Microsoft.Office.Core.MsoTriState HasChart { get; }
        Chart Chart { get; }
        dynamic OLEFormat { get; }
        dynamic TextFrame2 { get; }
        dynamic TextFrame { get; }

        /// <summary>Selects the shape, adding it to the selected shapes when Replace is false.</summary>
        void Select([Optional] object Replace);

        /// <summary>The picture behind the shape (a Picture: its Formula).</summary>
        dynamic DrawingObject { get; }

        /// <summary>The group the shape is in; the stand-in groups no shapes.</summary>
        Shape ParentGroup { get; }

        LineFormat Line { get; }

        /// <summary>Puts a picture of the shape, of its size, on the clipboard.</summary>
        object CopyPicture(XlPictureAppearance Appearance = XlPictureAppearance.xlScreen, XlCopyPictureFormat Format = XlCopyPictureFormat.xlPicture);
    }

    public class ShapeClass : Shape
    {
        internal ShapeClass(int id, string name, Microsoft.Office.Core.MsoShapeType type, RangeClass at, float width, float height)
        {
            ID = id;
            Name = name;
            Type = type;
            _at = at;
            Width = width;
            Height = height;
            Top = (float)(double)at.Top;
            Left = (float)(double)at.Left;
        }

        private readonly RangeClass _at;
        internal WorksheetClass Sheet => _at.Sheet;

        /// <summary>The chart object whose shape this is, or null.</summary>
        internal ChartObjectClass ChartHolder;

        public int ID { get; }
        public int ZOrderPosition => ID;
        public string Name { get; set; }
        public Microsoft.Office.Core.MsoShapeType Type { get; }
        public dynamic GroupItems => throw A1.Error("This member can only be accessed for a group.");
        public Range TopLeftCell => new RangeClass(_at.Sheet, _at.Row1, _at.Column1, _at.Row1, _at.Column1);
        public float Width { get; set; }
        public float Height { get; set; }
        public float Top { get; set; }
        public float Left { get; set; }
        public Microsoft.Office.Core.MsoAutoShapeType AutoShapeType => Microsoft.Office.Core.MsoAutoShapeType.msoShapeNotPrimitive;
        public Microsoft.Office.Core.MsoTriState HasChart => ChartHolder != null ? Microsoft.Office.Core.MsoTriState.msoTrue : Microsoft.Office.Core.MsoTriState.msoFalse;
        public Chart Chart => ChartHolder?.Chart ?? throw A1.Error("This member can only be accessed for a chart object.");
        public dynamic OLEFormat => throw A1.Error("This member can only be accessed for an OLE object.");
        public dynamic TextFrame2 => throw A1.Error("This shape has no text frame.");
        internal TextFrame NoteFrame;
        public dynamic TextFrame => NoteFrame ?? throw A1.Error("This shape has no text frame.");
        public dynamic DrawingObject { get; } = new PictureClass();
        public Shape ParentGroup => throw A1.Error("This member can only be accessed for a group item.");
        public LineFormat Line { get; } = new LineFormatClass();

        public void Select([Optional] object Replace)
        {
            if (_at.Sheet.Book.App.ActiveBook != _at.Sheet.Book || _at.Sheet.Book.ActiveSheetObject != _at.Sheet)
                throw A1.Error("Select method of Shape class failed: the sheet isn't active.");
            if (ChartHolder != null)
                _at.Sheet.SelectedChart = ChartHolder;
        }

        public object CopyPicture(XlPictureAppearance Appearance = XlPictureAppearance.xlScreen, XlCopyPictureFormat Format = XlCopyPictureFormat.xlPicture)
        {
            Microsoft.Office.Core.PictureClipboard.Copy(Width, Height);
            return true;
        }
    }
}
