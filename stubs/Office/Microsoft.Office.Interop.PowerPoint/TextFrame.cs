// Stands in for Office (PowerPoint): a shape's text frame, and the class behind it.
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
        private readonly TextRangeClass _text;

        internal TextFrameClass(ShapeClass shape = null)
        {
            _text = new TextRangeClass(shape);
        }

        public MsoTriState HasText => _text.Text.Length > 0 ? MsoTriState.msoTrue : MsoTriState.msoFalse;
        public TextRange TextRange => _text;
        public PpAutoSize AutoSize { get; set; } = PpAutoSize.ppAutoSizeNone;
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
