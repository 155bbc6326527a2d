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
    }

    public class TextFrameClass : TextFrame
    {
        private readonly TextRangeClass _text = new TextRangeClass();

        public MsoTriState HasText => _text.Text.Length > 0 ? MsoTriState.msoTrue : MsoTriState.msoFalse;
        public TextRange TextRange => _text;
    }
}
