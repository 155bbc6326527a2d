// Stands in for Office (Excel): a set of drawing objects.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("D572D0CB-D88A-4BB7-B595-230001FAAA2E")]
    public interface ShapeRange : System.Collections.IEnumerable
    {
        int Count { get; }

        Shape Item(object Index);
        int ID { get; }
        string Name { get; }

        /// <summary>The group that holds the shapes.</summary>
        Shape ParentGroup { get; }

        void Select([Optional] object Replace);

        [System.Runtime.CompilerServices.IndexerName("_Default")]
        Shape this[object Index] { get; }
    }
}
