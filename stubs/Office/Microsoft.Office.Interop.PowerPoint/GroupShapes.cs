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

        /// <summary>As the indexer, for callers that name the member.</summary>
        Shape Item(object Index);

        /// <summary>The shapes named or numbered by Index, or all of them.</summary>
        ShapeRange Range([Optional] object Index);
    }

    public class GroupShapesClass : GroupShapes
    {
        private readonly ShapeClass _group;

        internal GroupShapesClass(ShapeClass group)
        {
            _group = group;
        }

        public int Count => _group.Members.Count;

        [IndexerName("_Default")]
        public Shape this[object Index] => Index is int position && position >= 1 && position <= Count
            ? _group.Members[position - 1]
            : _group.Members.Find(s => s.Name == Index as string) ?? throw new COMException("No shape " + Index + " in the group.");

        public Shape Item(object Index) => this[Index];

        public ShapeRange Range([Optional] object Index)
        {
            if (Index == null || Index == System.Type.Missing)
                return new ShapeRangeClass(_group.Members.ToArray());
            var indexes = Index is System.Array array ? System.Linq.Enumerable.Cast<object>(array) : new[] { Index };
            return new ShapeRangeClass(System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Select(indexes, i => (ShapeClass)this[i])));
        }

        public System.Collections.IEnumerator GetEnumerator() => _group.Members.ToArray().GetEnumerator();
    }
}
