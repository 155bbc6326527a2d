// Stands in for Office (PowerPoint): a set of shapes, as a selection gives it, and the class behind it.
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("919188C0-541C-47D1-89CF-9678DE17B602")]
    public interface ShapeRange : IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        Shape this[object Index] { get; }
    }

    public class ShapeRangeClass : ShapeRange
    {
        private readonly ShapeClass[] _shapes;

        internal ShapeRangeClass(ShapeClass[] shapes)
        {
            _shapes = shapes;
        }

        public int Count => _shapes.Length;

        [IndexerName("_Default")]
        public Shape this[object Index] => Index is int position && position >= 1 && position <= Count
            ? _shapes[position - 1]
            : System.Array.Find(_shapes, s => s.Name == Index as string) ?? throw new COMException("No shape " + Index + ".");

        public IEnumerator GetEnumerator()
        {
            return _shapes.GetEnumerator();
        }
    }
}
