// Stands in for Office (Word): an object in the text layer.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("D38CDA61-5B44-4E82-B75A-336F1ACA0991")]
    public interface InlineShape
    {
        WdInlineShapeType Type { get; }
        string AlternativeText { get; set; }
        OLEFormat OLEFormat { get; }
        Range Range { get; }
    }
}
