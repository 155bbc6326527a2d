// Stands in for Office (PowerPoint): a set of shapes, as a selection gives it, or a slide's or layout's background,
// and the class behind it. Its fill and callout are those of its first shape (of a background, its fill).
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("919188C0-541C-47D1-89CF-9678DE17B602")]
    public interface ShapeRange : IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        Shape this[object Index] { get; }

        /// <summary>As the indexer, for callers that name the member.</summary>
        Shape Item(object Index);

        /// <summary>The type of the range's one shape; mixed for several.</summary>
        MsoShapeType Type { get; }

        /// <summary>msoTrue when the shapes lie inside a group.</summary>
        MsoTriState Child { get; }

        /// <summary>The group the shapes lie in (only for child shapes).</summary>
        Shape ParentGroup { get; }

        FillFormat Fill { get; }
        CalloutFormat Callout { get; }

        /// <summary>Selects the shapes, in place of the selection (msoTrue) or beside it.</summary>
        void Select(MsoTriState Replace = MsoTriState.msoTrue);
    }

    public class ShapeRangeClass : ShapeRange
    {
        private readonly ShapeClass[] _shapes;
        private readonly FillFormat _background;

        internal ShapeRangeClass(ShapeClass[] shapes)
        {
            _shapes = shapes;
        }

        /// <summary>A background: no shapes, a fill.</summary>
        internal ShapeRangeClass(FillFormat background)
        {
            _shapes = new ShapeClass[0];
            _background = background;
        }

        public int Count => _shapes.Length;

        public Shape Item(object Index) => this[Index];

        public MsoShapeType Type => Count == 1 ? _shapes[0].Type : MsoShapeType.msoShapeTypeMixed;

        /// <summary>The stand-in's shapes are never grouped: no range is a child.</summary>
        public MsoTriState Child => MsoTriState.msoFalse;

        public Shape ParentGroup => throw new COMException("This member can only be accessed for a child shape.");

        [IndexerName("_Default")]
        public Shape this[object Index] => Index is int position && position >= 1 && position <= Count
            ? _shapes[position - 1]
            : System.Array.Find(_shapes, s => s.Name == Index as string) ?? throw new COMException("No shape " + Index + ".");

        public FillFormat Fill => _background ?? (Count > 0 ? _shapes[0].Fill : throw new COMException("The range has no shapes."));
        public CalloutFormat Callout => Count > 0 ? _shapes[0].Callout : throw new COMException("The range has no shapes.");

        public void Select(MsoTriState Replace = MsoTriState.msoTrue)
        {
            for (int i = 0; i < _shapes.Length; i++)
                _shapes[i].Select(i == 0 ? Replace : MsoTriState.msoFalse);
        }

        public IEnumerator GetEnumerator()
        {
            return _shapes.GetEnumerator();
        }
    }
}
