// Stands in for Office (PowerPoint): a master's text styles (default, title, body), and the class behind it.
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("7E1C5A8B-4D93-4F26-B0E7-2A9D6C3F8B15")]
    public interface TextStyles
    {
        [IndexerName("_Default")]
        TextStyle this[PpTextStyleType Type] { get; }
    }

    public class TextStylesClass : TextStyles
    {
        private readonly TextStyleClass _default = new TextStyleClass(18, 18);
        private readonly TextStyleClass _title = new TextStyleClass(44, 44);
        private readonly TextStyleClass _body = new TextStyleClass(28, 4);

        [IndexerName("_Default")]
        public TextStyle this[PpTextStyleType Type] => Type == PpTextStyleType.ppTitleStyle ? _title
            : Type == PpTextStyleType.ppBodyStyle ? _body : _default;
    }
}
