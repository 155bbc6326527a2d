// Stands in for Office: a paragraph's format as TextFrame2 gives it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("996A9ECA-F3DA-48B5-8052-43E07C85B1E7")]
    public interface ParagraphFormat2
    {
        float FirstLineIndent { get; set; }
        float LeftIndent { get; set; }
        int IndentLevel { get; set; }
    }
}
