// Stands in for Office (PowerPoint): a shape on a slide, and the class behind it.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("3B44D8C9-3C37-467C-A927-BE91667C4756")]
    public interface Shape
    {
        /// <summary>The shape's ID, unique on its slide.</summary>
        int Id { get; }

        string Name { get; set; }
        MsoShapeType Type { get; }
        float Left { get; set; }
        float Top { get; set; }
        float Width { get; set; }
        float Height { get; set; }
        MsoTriState HasTextFrame { get; }
        TextFrame TextFrame { get; }
        MsoTriState HasTable { get; }
        Table Table { get; }
        dynamic Parent { get; }
        Application Application { get; }
        Tags Tags { get; }
        dynamic Fill { get; }
        dynamic Line { get; }
        dynamic Shadow { get; }
        dynamic ThreeD { get; }
        dynamic TextFrame2 { get; }

        /// <summary>The shapes of a group; a shape that is no group throws, as in Office.</summary>
        GroupShapes GroupItems { get; }

        /// <summary>The OLE object of an embedded object; any other shape throws, as in Office.</summary>
        OLEFormat OLEFormat { get; }

        /// <summary>Removes the shape and keeps it on the application's clipboard.</summary>
        void Cut();

        /// <summary>Splits a group into its shapes; a shape that is no group throws, as in Office.</summary>
        ShapeRange Ungroup();

        /// <summary>Adds a copy of the shape to its slide, offset as Office does.</summary>
        ShapeRange Duplicate();

        /// <summary>Selects the shape, in place of the selection or, with msoFalse, beside it.</summary>
        void Select(MsoTriState Replace = MsoTriState.msoTrue);

        void Delete();
    }

    public class ShapeClass : Shape
    {
        private readonly ShapesClass _shapes;
        private readonly TableClass _table;
        private readonly TextFrameClass _textFrame;

        internal ShapeClass(ShapesClass shapes, int id, string name, MsoShapeType type, TableClass table)
        {
            _shapes = shapes;
            Id = id;
            Name = name;
            Type = type;
            _table = table;
            _textFrame = table == null ? new TextFrameClass(this) : null;
        }

        public int Id { get; }
        public string Name { get; set; }
        public MsoShapeType Type { get; }
        public float Left { get; set; }
        public float Top { get; set; }
        public float Width { get; set; }
        public float Height { get; set; }
        public MsoTriState HasTextFrame => _textFrame != null ? MsoTriState.msoTrue : MsoTriState.msoFalse;
        public TextFrame TextFrame => _textFrame ?? throw new COMException("This shape has no text frame.");
        public MsoTriState HasTable => _table != null ? MsoTriState.msoTrue : MsoTriState.msoFalse;
        public Table Table => _table ?? throw new COMException("This shape is not a table.");
        public dynamic Parent => _shapes?.Slide;
        public Application Application => _shapes?.Slide.Slides.Presentation.App;
        public Tags Tags { get; } = new TagsClass();
        public dynamic Fill { get; } = new FormatBag();
        public dynamic Line { get; } = new FormatBag();
        public dynamic Shadow { get; } = new FormatBag();
        public dynamic ThreeD { get; } = new FormatBag();
        public dynamic TextFrame2 { get; } = new FormatBag();
        public GroupShapes GroupItems => throw new COMException("This member can only be accessed for a group.");
        public OLEFormat OLEFormat => throw new COMException("This member can only be accessed for an OLE object.");

        internal TableClass TableObject => _table;

        public ShapeRange Ungroup() => throw new COMException("This member can only be accessed for a group.");

        public void Cut()
        {
            var app = _shapes?.Slide.Slides.Presentation.App ?? throw new COMException("A table cell's shape can't be cut.");
            Delete();
            app.Clipboard = new[] { this };
        }

        public ShapeRange Duplicate()
        {
            if (_shapes == null)
                throw new COMException("A table cell's shape can't be duplicated.");
            var copy = _shapes.AddCopy(this);
            copy.Left += 10;
            copy.Top += 10;
            return new ShapeRangeClass(new[] { copy });
        }

        internal SlideClass Slide => _shapes?.Slide;

        public void Select(MsoTriState Replace = MsoTriState.msoTrue)
        {
            if (_shapes == null)
                throw new COMException("A table cell's shape can't be selected.");
            _shapes.Slide.Slides.Presentation.Window.SelectionObject.SelectShape(this, Replace != MsoTriState.msoFalse);
        }

        public void Delete()
        {
            if (_shapes == null)
                throw new COMException("A table cell's shape can't be deleted.");
            _shapes.List.Remove(this);
            _shapes.Slide.Slides.Presentation.Window.SelectionObject.Forget(this);
        }

        /// <summary>The shape that holds a table cell's text.</summary>
        internal static ShapeClass ForCell()
        {
            return new ShapeClass(null, 0, "", MsoShapeType.msoAutoShape, null);
        }
    }
}
