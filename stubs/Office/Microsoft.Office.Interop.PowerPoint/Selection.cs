// Stands in for Office (PowerPoint): what is selected in a window, and the class behind it.
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("D6042D22-1DAB-4151-B18F-99F87BF16594")]
    public interface Selection
    {
        PpSelectionType Type { get; }

        /// <summary>The selected shapes; PowerPoint refuses it when no shape is selected.</summary>
        ShapeRange ShapeRange { get; }

        /// <summary>msoTrue when shapes inside a group are selected.</summary>
        Microsoft.Office.Core.MsoTriState HasChildShapeRange { get; }

        /// <summary>The selected shapes inside a group.</summary>
        ShapeRange ChildShapeRange { get; }

        /// <summary>The selected slides, or the slide of the selected shapes.</summary>
        SlideRange SlideRange { get; }

        void Unselect();
        Application Application { get; }

        /// <summary>Selected text; the stand-in selects shapes and slides only, so this throws as Office does.</summary>
        TextRange TextRange { get; }
    }

    public class SelectionClass : Selection
    {
        private readonly List<ShapeClass> _shapes = new List<ShapeClass>();
        private readonly List<SlideClass> _slides = new List<SlideClass>();

        public PpSelectionType Type => _shapes.Count > 0 ? PpSelectionType.ppSelectionShapes
            : _slides.Count > 0 ? PpSelectionType.ppSelectionSlides : PpSelectionType.ppSelectionNone;

        /// <summary>The stand-in's shapes are never grouped: no child is ever selected.</summary>
        public Microsoft.Office.Core.MsoTriState HasChildShapeRange => Microsoft.Office.Core.MsoTriState.msoFalse;

        public ShapeRange ChildShapeRange => throw new COMException("Nothing appropriate is currently selected.");

        public ShapeRange ShapeRange => _shapes.Count > 0 ? new ShapeRangeClass(_shapes.ToArray()) : throw new COMException("Nothing appropriate is currently selected.");

        public SlideRange SlideRange => Type == PpSelectionType.ppSelectionNone
            ? throw new COMException("Nothing appropriate is currently selected.")
            : new SlideRangeClass(_shapes.Count > 0 ? _shapes.Select(s => s.Slide).Distinct().ToArray() : _slides.ToArray());

        internal ApplicationClass App { get; set; }

        public Application Application => App;

        public TextRange TextRange => throw new COMException("Nothing appropriate is currently selected.");

        public void Unselect()
        {
            Clear();
            App?.OnWindowSelectionChange(this);
        }

        private void Clear()
        {
            _shapes.Clear();
            _slides.Clear();
        }

        internal void SelectShape(ShapeClass shape, bool replace)
        {
            // Shapes are selected on one slide at a time.
            if (replace || _shapes.Any(s => s.Slide != shape.Slide))
                Clear();
            if (!_shapes.Contains(shape))
                _shapes.Add(shape);
            App?.OnWindowSelectionChange(this);
        }

        internal void SelectSlide(SlideClass slide)
        {
            Clear();
            _slides.Add(slide);
            App?.OnWindowSelectionChange(this);
        }

        internal void Forget(object deleted)
        {
            _shapes.RemoveAll(s => s == deleted || s.Slide == deleted);
            _slides.RemoveAll(s => s == deleted);
        }
    }
}
