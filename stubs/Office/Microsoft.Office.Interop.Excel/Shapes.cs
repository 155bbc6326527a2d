// Stands in for Office (Excel): a sheet's drawing objects, and the class behind it.
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("2A4F4D22-2D8D-46AD-B53A-571D940662EF")]
    public interface Shapes : System.Collections.IEnumerable
    {
        int Count { get; }

        [System.Runtime.CompilerServices.IndexerName("_Default")]
        Shape this[object Index] { get; }
    }

    public class ShapesClass : Shapes
    {
        private readonly List<ShapeClass> _shapes;

        internal ShapesClass(List<ShapeClass> shapes)
        {
            _shapes = shapes;
        }

        public int Count => _shapes.Count;

        /// <summary>A shape by its 1-based position or its name.</summary>
        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public Shape this[object Index]
        {
            get
            {
                object index = A1.Given(Index);
                ShapeClass shape = index is string name
                    ? _shapes.Find(s => s.Name == name)
                    : A1.ToInt(index, 0) is int position && position >= 1 && position <= _shapes.Count ? _shapes[position - 1] : null;
                return shape ?? throw A1.Error("The item with the specified name wasn't found.");
            }
        }

        public System.Collections.IEnumerator GetEnumerator() => _shapes.ToArray().GetEnumerator();
    }
}
