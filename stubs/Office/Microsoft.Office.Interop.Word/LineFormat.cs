// Stands in for Office (Word): a shape's outline.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("A1570753-3F15-4BCE-A041-928F190974D7")]
    public interface LineFormat
    {
        Microsoft.Office.Core.MsoTriState Visible { get; set; }
        float Weight { get; set; }
    }
}
