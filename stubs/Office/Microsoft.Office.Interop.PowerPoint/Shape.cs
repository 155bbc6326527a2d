// Stands in for Office (PowerPoint): a shape on a slide, master or layout, and the class behind it: its place, its
// text, table, fill, line and effects. The stand-in makes text boxes, auto shapes and tables; what belongs to other
// kinds of shape (charts, pictures, placeholders, callouts, connectors, groups, WordArt) is refused, as PowerPoint
// refuses it for a shape that is none.
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("3B44D8C9-3C37-467C-A927-BE91667C4756")]
    public interface Shape
    {
        /// <summary>msoTrue when the shape lies inside a group.</summary>
        MsoTriState Child { get; }

        /// <summary>The group the shape lies in (only for a child shape).</summary>
        Shape ParentGroup { get; }

        /// <summary>Copies the shape's formatting, to be applied to other shapes.</summary>
        void PickUp();

        /// <summary>The shape's ID, unique on its slide.</summary>
        int Id { get; }

        string Name { get; set; }
        MsoShapeType Type { get; }
        MsoAutoShapeType AutoShapeType { get; set; }
        float Left { get; set; }
        float Top { get; set; }
        float Width { get; set; }
        float Height { get; set; }
        float Rotation { get; set; }
        MsoTriState HorizontalFlip { get; }
        MsoTriState VerticalFlip { get; }
        MsoTriState Visible { get; set; }
        MsoTriState LockAspectRatio { get; set; }
        MsoTriState Locked { get; set; }
        string AlternativeText { get; set; }

        /// <summary>The shape's 1-based place in the order its slide draws its shapes.</summary>
        int ZOrderPosition { get; }

        MsoTriState HasTextFrame { get; }
        TextFrame TextFrame { get; }
        TextFrame2 TextFrame2 { get; }
        MsoTriState HasTable { get; }
        Table Table { get; }
        MsoTriState HasChart { get; }
        Chart Chart { get; }
        FillFormat Fill { get; }
        LineFormat Line { get; }
        ShadowFormat Shadow { get; }
        GlowFormat Glow { get; }
        SoftEdgeFormat SoftEdge { get; }
        ReflectionFormat Reflection { get; }
        Tags Tags { get; }
        MsoTriState Connector { get; }
        ConnectorFormat ConnectorFormat { get; }
        CalloutFormat Callout { get; }
        PictureFormat PictureFormat { get; }
        PlaceholderFormat PlaceholderFormat { get; }
        TextEffectFormat TextEffect { get; }
        /// <summary>The shapes of a group; a shape that is no group throws, as in Office.</summary>
        GroupShapes GroupItems { get; }

        dynamic Parent { get; }
        Application Application { get; }
        dynamic ThreeD { get; }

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

        /// <summary>A shape of the given type; theme gives the RGB of the theme colours its fill, line and text take.</summary>
        internal ShapeClass(ShapesClass shapes, int id, string name, MsoShapeType type, MsoAutoShapeType autoShapeType, TableClass table, Func<MsoThemeColorIndex, int?> theme)
        {
            _shapes = shapes;
            Id = id;
            Name = name;
            Type = type;
            AutoShapeType = autoShapeType;
            _table = table;
            bool isTextBox = type == MsoShapeType.msoTextBox;
            bool isAutoShape = type == MsoShapeType.msoAutoShape;
            var fill = new FillFormatClass(0, theme) { Visible = isAutoShape ? MsoTriState.msoTrue : MsoTriState.msoFalse };
            fill.ForeColor.ObjectThemeColor = isAutoShape ? MsoThemeColorIndex.msoThemeColorAccent1 : MsoThemeColorIndex.msoThemeColorBackground1;
            Fill = fill;
            var line = new LineFormatClass(0, 1, isAutoShape, theme);
            line.ForeColor.ObjectThemeColor = MsoThemeColorIndex.msoThemeColorAccent1;
            Line = line;
            Shadow = new ShadowFormatClass(theme);
            Glow = new GlowFormatClass(theme);
            if (table == null)
            {
                // Text in an auto shape is centred and light; a text box's is dark, left and top, and the box
                // grows to fit it.
                _textFrame = new TextFrameClass(this);
                _textFrame.Store.Theme = theme;
                _textFrame.Store.DefaultFont.ThemeColor = isAutoShape ? MsoThemeColorIndex.msoThemeColorBackground1 : MsoThemeColorIndex.msoThemeColorText1;
                if (isAutoShape)
                {
                    _textFrame.Store.Paragraph(0).Alignment = MsoParagraphAlignment.msoAlignCenter;
                    _textFrame.VerticalAnchor = MsoVerticalAnchor.msoAnchorMiddle;
                }
                if (isTextBox)
                    _textFrame.AutoSize2 = MsoAutoSize.msoAutoSizeShapeToFitText;
            }
        }

        public int Id { get; }
        public string Name { get; set; }
        public MsoShapeType Type { get; }
        public MsoAutoShapeType AutoShapeType { get; set; }
        public float Left { get; set; }
        public float Top { get; set; }
        public float Width { get; set; }
        public float Height { get; set; }
        public float Rotation { get; set; }
        public MsoTriState HorizontalFlip { get; } = MsoTriState.msoFalse;
        public MsoTriState VerticalFlip { get; } = MsoTriState.msoFalse;
        public MsoTriState Visible { get; set; } = MsoTriState.msoTrue;
        public MsoTriState LockAspectRatio { get; set; } = MsoTriState.msoFalse;
        public MsoTriState Locked { get; set; } = MsoTriState.msoFalse;
        public string AlternativeText { get; set; } = "";
        public int ZOrderPosition => _shapes == null ? 1 : _shapes.List.IndexOf(this) + 1;
        public MsoTriState HasTextFrame => _textFrame != null ? MsoTriState.msoTrue : MsoTriState.msoFalse;
        public TextFrame TextFrame => _textFrame ?? throw new COMException("This shape has no text frame.");
        public TextFrame2 TextFrame2 => new TextFrame2Class(_textFrame ?? throw new COMException("This shape has no text frame."));
        public MsoTriState HasTable => _table != null ? MsoTriState.msoTrue : MsoTriState.msoFalse;
        public Table Table => _table ?? throw new COMException("This shape is not a table.");
        public MsoTriState HasChart => MsoTriState.msoFalse;
        public Chart Chart => throw new COMException("This shape is not a chart.");
        public FillFormat Fill { get; }
        public LineFormat Line { get; }
        public ShadowFormat Shadow { get; }
        public GlowFormat Glow { get; }
        public SoftEdgeFormat SoftEdge { get; } = new SoftEdgeFormatClass();
        public ReflectionFormat Reflection { get; } = new ReflectionFormatClass();
        public Tags Tags { get; } = new TagsClass();
        public MsoTriState Connector { get; internal set; } = MsoTriState.msoFalse;
        public ConnectorFormat ConnectorFormat => throw new COMException("This shape is not a connector.");
        public CalloutFormat Callout => throw new COMException("This shape is not a callout.");
        public PictureFormat PictureFormat => throw new COMException("This shape is not a picture.");
        public PlaceholderFormat PlaceholderFormat => throw new COMException("This shape is not a placeholder.");

        /// <summary>The stand-in's shapes are never grouped: none is a child.</summary>
        public MsoTriState Child => MsoTriState.msoFalse;

        public Shape ParentGroup => throw new COMException("This member can only be accessed for a child shape.");

        /// <summary>The shape whose formatting was picked up last.</summary>
        internal static ShapeClass PickedUp { get; private set; }

        public void PickUp() => PickedUp = this;
        public TextEffectFormat TextEffect => throw new COMException("This shape is not WordArt.");
        public GroupShapes GroupItems => throw new COMException("This member can only be accessed for a group.");
        public dynamic Parent => _shapes?.Owner;
        public Application Application => Slide?.Slides.Presentation.App;
        public dynamic ThreeD { get; } = new FormatBag();
        public OLEFormat OLEFormat => throw new COMException("This member can only be accessed for an OLE object.");

        internal TableClass TableObject => _table;
        internal TextFrameClass TextFrameObject => _textFrame;

        public ShapeRange Ungroup() => throw new COMException("This member can only be accessed for a group.");

        public void Cut()
        {
            var app = Slide?.Slides.Presentation.App ?? throw new COMException("Only a shape on a slide can be cut.");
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
            if (Slide == null)
                throw new COMException("Only a shape on a slide can be selected.");
            Slide.Slides.Presentation.Window.SelectionObject.SelectShape(this, Replace != MsoTriState.msoFalse);
        }

        public void Delete()
        {
            if (_shapes == null)
                throw new COMException("A table cell's shape can't be deleted.");
            _shapes.List.Remove(this);
            Slide?.Slides.Presentation.Window.SelectionObject.Forget(this);
        }

        /// <summary>The shape that holds a table cell's text: white, with dark text.</summary>
        internal static ShapeClass ForCell(Func<MsoThemeColorIndex, int?> theme)
        {
            var shape = new ShapeClass(null, 0, "", MsoShapeType.msoAutoShape, MsoAutoShapeType.msoShapeRectangle, null, theme);
            shape.Fill.ForeColor.ObjectThemeColor = MsoThemeColorIndex.msoThemeColorBackground1;
            shape.Line.Visible = MsoTriState.msoFalse;
            shape._textFrame.Store.DefaultFont.ThemeColor = MsoThemeColorIndex.msoThemeColorText1;
            shape._textFrame.Store.Paragraph(0).Alignment = MsoParagraphAlignment.msoAlignLeft;
            shape._textFrame.VerticalAnchor = MsoVerticalAnchor.msoAnchorTop;
            return shape;
        }
    }
}
