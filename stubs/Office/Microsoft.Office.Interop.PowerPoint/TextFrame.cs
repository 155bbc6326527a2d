// Stands in for Office (PowerPoint): a shape's text frame: its text (office's TextStore), its margins and how the
// text sits in it; and the class behind it. TextFrame2 is Office's view of the same frame.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("100EF6DB-AEE1-4CF5-9340-240C1A02CCDE")]
    public interface TextFrame
    {
        MsoTriState HasText { get; }
        TextRange TextRange { get; }
        PpAutoSize AutoSize { get; set; }
        MsoTriState WordWrap { get; set; }
        MsoTextOrientation Orientation { get; set; }
        MsoVerticalAnchor VerticalAnchor { get; set; }
        MsoHorizontalAnchor HorizontalAnchor { get; set; }
        float MarginLeft { get; set; }
        float MarginRight { get; set; }
        float MarginTop { get; set; }
        float MarginBottom { get; set; }
    }

    public class TextFrameClass : TextFrame
    {
        private readonly ShapeClass _shape;

        internal TextFrameClass(ShapeClass shape = null)
        {
            _shape = shape;
            Store.Origin = () => new[] { (_shape?.Left ?? 0) + MarginLeft, (_shape?.Top ?? 0) + MarginTop };
        }

        /// <summary>The text of the frame.</summary>
        public TextStore Store { get; } = new TextStore();

        public MsoTriState HasText => Store.Length > 0 ? MsoTriState.msoTrue : MsoTriState.msoFalse;
        public TextRange TextRange => new TextRangeClass(Store, 0, Store.Length) { Parent = this };

        /// <summary>PowerPoint's name of Office's MsoAutoSize (TextFrame2); one that fits text to the shape has none.</summary>
        public PpAutoSize AutoSize
        {
            get => AutoSize2 == MsoAutoSize.msoAutoSizeShapeToFitText ? PpAutoSize.ppAutoSizeShapeToFitText
                : AutoSize2 == MsoAutoSize.msoAutoSizeMixed ? PpAutoSize.ppAutoSizeMixed : PpAutoSize.ppAutoSizeNone;
            set => AutoSize2 = value == PpAutoSize.ppAutoSizeShapeToFitText ? MsoAutoSize.msoAutoSizeShapeToFitText : MsoAutoSize.msoAutoSizeNone;
        }

        internal MsoAutoSize AutoSize2 { get; set; } = MsoAutoSize.msoAutoSizeNone;

        public MsoTriState WordWrap { get; set; } = MsoTriState.msoTrue;
        public MsoTextOrientation Orientation { get; set; } = MsoTextOrientation.msoTextOrientationHorizontal;
        public MsoVerticalAnchor VerticalAnchor { get; set; } = MsoVerticalAnchor.msoAnchorTop;
        public MsoHorizontalAnchor HorizontalAnchor { get; set; } = MsoHorizontalAnchor.msoAnchorNone;
        public float MarginLeft { get; set; } = 7.2f;
        public float MarginRight { get; set; } = 7.2f;
        public float MarginTop { get; set; } = 3.6f;
        public float MarginBottom { get; set; } = 3.6f;
    }
}
