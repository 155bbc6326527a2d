// Stands in for Office (PowerPoint): the font of a range of text, a bullet or a text style level, and the class
// behind it: PowerPoint's view of Office's font (office's Font2Class).
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("7B3E9A1C-4D62-4F85-B0A7-C1E5D8F2A396")]
    public interface Font
    {
        string Name { get; set; }
        string NameFarEast { get; set; }

        /// <summary>The font of the text's Latin characters.</summary>
        string NameAscii { get; set; }
        string NameComplexScript { get; set; }
        float Size { get; set; }
        MsoTriState Bold { get; set; }
        MsoTriState Italic { get; set; }
        MsoTriState Underline { get; set; }
        MsoTriState Subscript { get; set; }
        MsoTriState Superscript { get; set; }
        MsoTriState Embedded { get; }
        ColorFormat Color { get; }
    }

    public class FontClass : Font
    {
        private readonly Font2Class _font;

        public FontClass(Font2Class font)
        {
            _font = font;
        }

        public string Name { get => _font.Name; set => _font.Name = value; }

        /// <summary>The stand-in keeps one font for all scripts: the Latin font is the font.</summary>
        public string NameAscii { get => Name; set => Name = value; }
        public string NameFarEast { get => _font.NameFarEast; set => _font.NameFarEast = value; }
        public string NameComplexScript { get => _font.NameComplexScript; set => _font.NameComplexScript = value; }
        public float Size { get => _font.Size; set => _font.Size = value; }
        public MsoTriState Bold { get => _font.Bold; set => _font.Bold = value; }
        public MsoTriState Italic { get => _font.Italic; set => _font.Italic = value; }
        public MsoTriState Subscript { get => _font.Subscript; set => _font.Subscript = value; }
        public MsoTriState Superscript { get => _font.Superscript; set => _font.Superscript = value; }
        public MsoTriState Embedded => _font.Embedded;
        public ColorFormat Color => new TextColorFormatClass(_font.Color);

        /// <summary>Any underline style counts as underlined; underlining sets a single line.</summary>
        public MsoTriState Underline
        {
            get
            {
                var style = _font.UnderlineStyle;
                return style == MsoTextUnderlineType.msoUnderlineMixed ? MsoTriState.msoTriStateMixed
                    : style == MsoTextUnderlineType.msoNoUnderline ? MsoTriState.msoFalse : MsoTriState.msoTrue;
            }
            set => _font.UnderlineStyle = value == MsoTriState.msoTrue || value == MsoTriState.msoCTrue
                ? MsoTextUnderlineType.msoUnderlineSingleLine : MsoTextUnderlineType.msoNoUnderline;
        }
    }
}
