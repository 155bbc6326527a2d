// Stands in for Office (PowerPoint): a level of a text style: a font and a paragraph format of their own; and the
// class behind it.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("E8B5D1A3-2C69-4F47-A3D0-9B6E4C2F1A58")]
    public interface TextStyleLevel
    {
        Font Font { get; }
        ParagraphFormat ParagraphFormat { get; }
    }

    public class TextStyleLevelClass : TextStyleLevel
    {
        private readonly TextStore _style = new TextStore();

        internal TextStyleLevelClass(float size, int level)
        {
            _style.DefaultFont.Size = size;
            _style.Paragraph(0).IndentLevel = level;
        }

        public Font Font => new FontClass(new Font2Class(_style, 0, 0));
        public ParagraphFormat ParagraphFormat => new ParagraphFormatClass(new ParagraphFormat2Class(_style, 0, 0));
    }
}
