// Stands in for Office (Word): a table's row.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("59975646-2F34-46EE-B26E-3DE6737313AA")]
    public interface Row
    {
        int Index { get; }
    }
}
