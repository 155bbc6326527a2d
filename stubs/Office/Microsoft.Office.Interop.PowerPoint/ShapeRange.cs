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

        /// <summary>Lines the shapes up on one edge or centre line of their bounds (msoTrue: of the slide).</summary>
        void Align(MsoAlignCmd AlignCmd, MsoTriState RelativeTo = MsoTriState.msoFalse);

        /// <summary>Spaces the shapes evenly across their bounds (msoTrue: across the slide), in the order of their centres.</summary>
        void Distribute(MsoDistributeCmd DistributeCmd, MsoTriState RelativeTo);

        /// <summary>Puts the shapes on the application's clipboard, for Paste.</summary>
        void Copy();

        /// <summary>Makes one group shape of the shapes (two or more, of one slide).</summary>
        Shape Group();

        /// <summary>Splits each group of the range; the shapes that were in them, and the range's other shapes as they are.</summary>
        ShapeRange Ungroup();

        /// <summary>The shapes of the range's one group.</summary>
        GroupShapes GroupItems { get; }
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

        public MsoTriState Child => Count > 0 && System.Array.TrueForAll(_shapes, s => s.Group != null) ? MsoTriState.msoTrue : MsoTriState.msoFalse;

        public Shape ParentGroup => Child == MsoTriState.msoTrue ? _shapes[0].Group : throw new COMException("This member can only be accessed for a child shape.");

        public void Copy()
        {
            var app = (Count > 0 ? _shapes[0].Slide : null)?.Slides.Presentation.App ?? throw new COMException("Only shapes on a slide can be copied.");
            app.Clipboard = (ShapeClass[])_shapes.Clone();
        }

        public Shape Group() => Count > 0 && _shapes[0].Shapes != null ? _shapes[0].Shapes.Group(_shapes) : throw new COMException("Only two or more shapes of one slide can be grouped.");

        public ShapeRange Ungroup()
        {
            var shapes = new System.Collections.Generic.List<ShapeClass>();
            foreach (var shape in _shapes)
                if (shape.Type != MsoShapeType.msoGroup)
                    shapes.Add(shape);
                else
                    foreach (ShapeClass member in shape.Ungroup())
                        shapes.Add(member);
            return new ShapeRangeClass(shapes.ToArray());
        }

        public GroupShapes GroupItems => Count == 1 ? _shapes[0].GroupItems : throw new COMException("This member can only be accessed for a single shape.");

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

        /// <summary>The bounds the shapes align or distribute in: the slide's or their own.</summary>
        private (float Left, float Top, float Right, float Bottom) Bounds(MsoTriState relativeTo)
        {
            var slide = _shapes.Length > 0 ? _shapes[0].Slide : null;
            if (relativeTo == MsoTriState.msoTrue && slide != null)
                return (0, 0, slide.Slides.Presentation.PageSetup.SlideWidth, slide.Slides.Presentation.PageSetup.SlideHeight);
            return (System.Linq.Enumerable.Min(_shapes, s => s.Left), System.Linq.Enumerable.Min(_shapes, s => s.Top),
                System.Linq.Enumerable.Max(_shapes, s => s.Left + s.Width), System.Linq.Enumerable.Max(_shapes, s => s.Top + s.Height));
        }

        public void Align(MsoAlignCmd AlignCmd, MsoTriState RelativeTo = MsoTriState.msoFalse)
        {
            if (_shapes.Length == 0) return;
            var b = Bounds(RelativeTo);
            foreach (var s in _shapes)
            {
                switch (AlignCmd)
                {
                    case MsoAlignCmd.msoAlignLefts: s.Left = b.Left; break;
                    case MsoAlignCmd.msoAlignCenters: s.Left = (b.Left + b.Right - s.Width) / 2; break;
                    case MsoAlignCmd.msoAlignRights: s.Left = b.Right - s.Width; break;
                    case MsoAlignCmd.msoAlignTops: s.Top = b.Top; break;
                    case MsoAlignCmd.msoAlignMiddles: s.Top = (b.Top + b.Bottom - s.Height) / 2; break;
                    case MsoAlignCmd.msoAlignBottoms: s.Top = b.Bottom - s.Height; break;
                }
            }
        }

        public void Distribute(MsoDistributeCmd DistributeCmd, MsoTriState RelativeTo)
        {
            if (_shapes.Length < 2 && RelativeTo != MsoTriState.msoTrue) return;
            var b = Bounds(RelativeTo);
            bool horizontal = DistributeCmd == MsoDistributeCmd.msoDistributeHorizontally;
            var ordered = System.Linq.Enumerable.ToArray(System.Linq.Enumerable.OrderBy(_shapes, s => horizontal ? s.Left + s.Width / 2 : s.Top + s.Height / 2));
            float used = System.Linq.Enumerable.Sum(ordered, s => horizontal ? s.Width : s.Height);
            float gap = ((horizontal ? b.Right - b.Left : b.Bottom - b.Top) - used) / (RelativeTo == MsoTriState.msoTrue ? ordered.Length + 1 : ordered.Length - 1);
            float next = (horizontal ? b.Left : b.Top) + (RelativeTo == MsoTriState.msoTrue ? gap : 0);
            foreach (var s in ordered)
            {
                if (horizontal) { s.Left = next; next += s.Width + gap; }
                else { s.Top = next; next += s.Height + gap; }
            }
        }

        public IEnumerator GetEnumerator()
        {
            return _shapes.GetEnumerator();
        }
    }
}
