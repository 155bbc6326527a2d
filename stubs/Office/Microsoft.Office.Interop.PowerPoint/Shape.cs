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

        /// <summary>Gives the shape the formatting that PickUp copied last.</summary>
        void Apply();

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

        /// <summary>Puts the shape on the application's clipboard, for Paste.</summary>
        void Copy();

        /// <summary>Writes a picture of the shape's size to the file (a blank one: the stand-in draws no shapes).</summary>
        void Export(string PathName, PpShapeFormat Filter, int ScaleWidth = 0, int ScaleHeight = 0);

        /// <summary>Selects the shape, in place of the selection or, with msoFalse, beside it.</summary>
        void Select(MsoTriState Replace = MsoTriState.msoTrue);

        /// <summary>Moves the shape in its slide's stacking order.</summary>
        void ZOrder(MsoZOrderCmd ZOrderCmd);

        /// <summary>Scales the height (of its present size) from the given anchor.</summary>
        void ScaleHeight(float Factor, MsoTriState RelativeToOriginalSize, MsoScaleFrom fScale = MsoScaleFrom.msoScaleFromTopLeft);

        /// <summary>Scales the width (of its present size) from the given anchor.</summary>
        void ScaleWidth(float Factor, MsoTriState RelativeToOriginalSize, MsoScaleFrom fScale = MsoScaleFrom.msoScaleFromTopLeft);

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
            if (table != null)
                table.Shape = this;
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
        private float _left, _top, _width, _height;

        /// <summary>A group's shapes move with it.</summary>
        public float Left
        {
            get => Cell?.Bounds.Left ?? _left;
            set
            {
                Members?.ForEach(m => m.Left += value - _left);
                _left = value;
            }
        }

        public float Top
        {
            get => Cell?.Bounds.Top ?? _top;
            set
            {
                Members?.ForEach(m => m.Top += value - _top);
                _top = value;
            }
        }

        /// <summary>A group's shapes are scaled with it, from its left edge.</summary>
        public float Width
        {
            get => Cell?.Bounds.Width ?? _width;
            set
            {
                if (_width > 0)
                    Members?.ForEach(m => { m.Left = _left + (m.Left - _left) * value / _width; m.Width *= value / _width; });
                _width = value;
            }
        }

        /// <summary>A group's shapes are scaled with it, from its top edge.</summary>
        public float Height
        {
            get => Cell?.Bounds.Height ?? _height;
            set
            {
                if (_height > 0)
                    Members?.ForEach(m => { m.Top = _top + (m.Top - _top) * value / _height; m.Height *= value / _height; });
                _height = value;
            }
        }

        /// <summary>The shapes of a group, in their drawing order; null for a shape that is no group.</summary>
        internal System.Collections.Generic.List<ShapeClass> Members { get; set; }

        /// <summary>The table cell whose shape this is: it lies where the cell (or the merged area it begins) lies.</summary>
        internal CellClass Cell { get; set; }

        /// <summary>The group the shape lies in, while it does.</summary>
        internal ShapeClass Group { get; set; }

        /// <summary>The shapes the shape lies on (null for a table cell's).</summary>
        internal ShapesClass Shapes => _shapes;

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
        public PlaceholderFormat PlaceholderFormat => Placeholder ?? throw new COMException("This shape is not a placeholder.");
        internal PlaceholderFormatClass Placeholder { get; set; }

        public MsoTriState Child => Group != null ? MsoTriState.msoTrue : MsoTriState.msoFalse;

        public Shape ParentGroup => Group ?? throw new COMException("This member can only be accessed for a child shape.");

        /// <summary>The shape whose formatting was picked up last.</summary>
        internal static ShapeClass PickedUp { get; private set; }

        public void PickUp() => PickedUp = this;

        public void Apply()
        {
            var source = PickedUp ?? throw new COMException("No formatting has been picked up.");
            Fill.Visible = source.Fill.Visible;
            Fill.ForeColor.RGB = source.Fill.ForeColor.RGB;
            Line.Visible = source.Line.Visible;
            Line.ForeColor.RGB = source.Line.ForeColor.RGB;
            Line.Weight = source.Line.Weight;
            Line.DashStyle = source.Line.DashStyle;
        }
        public TextEffectFormat TextEffect => throw new COMException("This shape is not WordArt.");
        public GroupShapes GroupItems => Members != null ? new GroupShapesClass(this) : throw new COMException("This member can only be accessed for a group.");
        public dynamic Parent => _shapes?.Owner;
        public Application Application => Slide?.Slides.Presentation.App;
        public dynamic ThreeD { get; } = new FormatBag();
        public OLEFormat OLEFormat => OLEObject ?? throw new COMException("This member can only be accessed for an OLE object.");

        /// <summary>What an embedded object keeps (Shapes.AddOLEObject).</summary>
        internal OLEFormatClass OLEObject { get; set; }

        internal TableClass TableObject => _table;
        internal TextFrameClass TextFrameObject => _textFrame;

        public ShapeRange Ungroup() => Members != null ? _shapes.Ungroup(this) : throw new COMException("This member can only be accessed for a group.");

        public void Cut()
        {
            var app = Slide?.Slides.Presentation.App ?? throw new COMException("Only a shape on a slide can be cut.");
            Delete();
            app.Clipboard = new[] { this };
        }

        public void Copy()
        {
            var app = Slide?.Slides.Presentation.App ?? throw new COMException("Only a shape on a slide can be copied.");
            app.Clipboard = new[] { this };
        }

        public void Export(string PathName, PpShapeFormat Filter, int ScaleWidth = 0, int ScaleHeight = 0)
        {
            using (var picture = new System.Drawing.Bitmap(System.Math.Max(1, ScaleWidth > 0 ? ScaleWidth : (int)Width), System.Math.Max(1, ScaleHeight > 0 ? ScaleHeight : (int)Height)))
            {
                using (var graphics = System.Drawing.Graphics.FromImage(picture))
                    graphics.Clear(System.Drawing.Color.White);
                picture.Save(PathName, Filter == PpShapeFormat.ppShapeFormatJPG ? System.Drawing.Imaging.ImageFormat.Jpeg : System.Drawing.Imaging.ImageFormat.Png);
            }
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

        public void ZOrder(MsoZOrderCmd ZOrderCmd)
        {
            if (_shapes == null) return;
            var list = _shapes.List;
            int index = list.IndexOf(this);
            int target;
            switch (ZOrderCmd)
            {
                case MsoZOrderCmd.msoBringToFront: target = list.Count - 1; break;
                case MsoZOrderCmd.msoSendToBack: target = 0; break;
                case MsoZOrderCmd.msoBringForward: target = Math.Min(index + 1, list.Count - 1); break;
                case MsoZOrderCmd.msoSendBackward: target = Math.Max(index - 1, 0); break;
                default: return;
            }
            list.RemoveAt(index);
            list.Insert(target, this);
        }

        public void ScaleHeight(float Factor, MsoTriState RelativeToOriginalSize, MsoScaleFrom fScale = MsoScaleFrom.msoScaleFromTopLeft)
        {
            float grown = Height * Factor - Height;
            Top -= fScale == MsoScaleFrom.msoScaleFromMiddle ? grown / 2 : fScale == MsoScaleFrom.msoScaleFromBottomRight ? grown : 0;
            Height += grown;
        }

        public void ScaleWidth(float Factor, MsoTriState RelativeToOriginalSize, MsoScaleFrom fScale = MsoScaleFrom.msoScaleFromTopLeft)
        {
            float grown = Width * Factor - Width;
            Left -= fScale == MsoScaleFrom.msoScaleFromMiddle ? grown / 2 : fScale == MsoScaleFrom.msoScaleFromBottomRight ? grown : 0;
            Width += grown;
        }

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
