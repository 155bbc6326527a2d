// Stands in for Office (Word): a set of floating shapes.
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("9C4F34A0-4319-451C-AC2C-BCDA3A213BB5")]
    public interface ShapeRange : System.Collections.IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        Shape this[object Index] { get; }
    }
}
