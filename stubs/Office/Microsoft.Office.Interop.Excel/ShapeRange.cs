// Stands in for Office (Excel): a set of drawing objects, and the class behind it.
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

    public class ShapeRangeClass : ShapeRange
    {
        private readonly ShapeClass[] _shapes;

        internal ShapeRangeClass(params ShapeClass[] shapes)
        {
            _shapes = shapes;
        }

        public int Count => _shapes.Length;
        public Shape Item(object Index) => this[Index];
        public int ID => _shapes.Length == 1 ? _shapes[0].ID : throw A1.Error("This member can only be accessed for a single shape.");
        public string Name => _shapes.Length == 1 ? _shapes[0].Name : throw A1.Error("This member can only be accessed for a single shape.");
        public Shape ParentGroup => throw A1.Error("This member can only be accessed for a group item.");

        /// <summary>
        /// Each shape is selected in turn, with Replace passed along, but ShapeClass.Select ignores
        /// Replace and only checks that the sheet is active and marks a chart as selected; Excel
        /// selects all the range's shapes together.
        /// </summary>
        public void Select([Optional] object Replace)
        {
            foreach (var shape in _shapes)
                shape.Select(Replace);
        }

        [System.Runtime.CompilerServices.IndexerName("_Default")]
        public Shape this[object Index]
        {
            get
            {
                object index = A1.Given(Index);
                ShapeClass shape = index is string name
                    ? System.Array.Find(_shapes, s => s.Name == name)
                    : A1.ToInt(index, 0) is int position && position >= 1 && position <= _shapes.Length ? _shapes[position - 1] : null;
                return shape ?? throw A1.Error("The item with the specified name wasn't found.");
            }
        }

        public System.Collections.IEnumerator GetEnumerator() => _shapes.GetEnumerator();
    }
}
