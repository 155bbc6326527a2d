// Stands in for Office (PowerPoint): the layouts of a slide master, and the class behind it. A master has a layout
// for each kind of slide that Slides.Add makes.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("5A2E8C3F-9D16-4B74-A3C0-E7B1D6F4A259")]
    public interface CustomLayouts : IEnumerable
    {
        int Count { get; }

        /// <summary>A layout by its 1-based position.</summary>
        [IndexerName("_Default")]
        CustomLayout this[int Index] { get; }
    }

    public class CustomLayoutsClass : CustomLayouts
    {
        private readonly List<CustomLayoutClass> _layouts = new List<CustomLayoutClass>();

        internal CustomLayoutsClass(PresentationClass presentation, MasterClass master)
        {
            foreach (var kind in new[] { PpSlideLayout.ppLayoutTitle, PpSlideLayout.ppLayoutText, PpSlideLayout.ppLayoutTitleOnly, PpSlideLayout.ppLayoutBlank })
                _layouts.Add(new CustomLayoutClass(presentation, master, kind));
        }

        public int Count => _layouts.Count;

        [IndexerName("_Default")]
        public CustomLayout this[int Index] => Index >= 1 && Index <= Count ? _layouts[Index - 1] : throw new COMException("No layout " + Index + ".");

        /// <summary>The layout of a kind of slide, or the first layout.</summary>
        internal CustomLayoutClass For(PpSlideLayout layout) => _layouts.Find(l => l.Kind == layout) ?? _layouts[0];

        public IEnumerator GetEnumerator() => _layouts.ToArray().GetEnumerator();
    }
}
