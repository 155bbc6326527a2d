// Stands in for Office (PowerPoint): Office's view of a shape's text frame, and the class behind it, on the same
// frame as TextFrame.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("3E7C1B9A-8D24-4F63-A5E0-6B2D9C4F1A87")]
    public interface TextFrame2
    {
        MsoTriState HasText { get; }
        TextRange2 TextRange { get; }
        float MarginLeft { get; set; }
        float MarginRight { get; set; }
        float MarginTop { get; set; }
        float MarginBottom { get; set; }
        MsoAutoSize AutoSize { get; set; }
        MsoTextOrientation Orientation { get; set; }
        MsoVerticalAnchor VerticalAnchor { get; set; }
        MsoTriState WordWrap { get; set; }
    }

    public class TextFrame2Class : TextFrame2
    {
        private readonly TextFrameClass _frame;

        public TextFrame2Class(TextFrameClass frame)
        {
            _frame = frame;
        }

        public MsoTriState HasText => _frame.HasText;
        public TextRange2 TextRange => new TextRange2Class(_frame.Store, 0, _frame.Store.Length);
        public float MarginLeft { get => _frame.MarginLeft; set => _frame.MarginLeft = value; }
        public float MarginRight { get => _frame.MarginRight; set => _frame.MarginRight = value; }
        public float MarginTop { get => _frame.MarginTop; set => _frame.MarginTop = value; }
        public float MarginBottom { get => _frame.MarginBottom; set => _frame.MarginBottom = value; }
        public MsoAutoSize AutoSize { get => _frame.AutoSize2; set => _frame.AutoSize2 = value; }
        public MsoTextOrientation Orientation { get => _frame.Orientation; set => _frame.Orientation = value; }
        public MsoVerticalAnchor VerticalAnchor { get => _frame.VerticalAnchor; set => _frame.VerticalAnchor = value; }
        public MsoTriState WordWrap { get => _frame.WordWrap; set => _frame.WordWrap = value; }
    }
}
