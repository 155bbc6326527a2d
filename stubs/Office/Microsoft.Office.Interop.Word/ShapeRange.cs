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

        /// <summary>What holds the shapes (a document's story).</summary>
        dynamic Parent { get; }

        /// <summary>Selects the shapes; Replace false adds them to the selection.</summary>
        void Select([Optional] object Replace);
    }

    /// <summary>A document's floating shapes. The stand-in's documents hold none.</summary>
    [ComImport, Guid("D8797C3F-CB4E-4B60-969B-2761D6F08B6D")]
    public interface Shapes
    {
        int Count { get; }

        /// <summary>Some of the shapes, by position or name.</summary>
        ShapeRange Range(object Index);
    }
}
