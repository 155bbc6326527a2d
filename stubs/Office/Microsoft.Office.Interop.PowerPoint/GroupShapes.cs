// Stands in for Office (PowerPoint): the shapes inside a group shape.
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("149FFE19-5167-45CF-A393-D24FFA95150A")]
    public interface GroupShapes : System.Collections.IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        Shape this[object Index] { get; }

        /// <summary>The shapes named or numbered by Index, or all of them.</summary>
        ShapeRange Range([Optional] object Index);
    }
}
