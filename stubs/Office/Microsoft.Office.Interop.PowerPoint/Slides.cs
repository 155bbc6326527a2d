// Stands in for Office (PowerPoint): a presentation's slides, and the class behind it.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("2A39FE31-33FC-4A15-8300-88C2F51ACAD7")]
    public interface Slides : IEnumerable
    {
        int Count { get; }

        /// <summary>A slide by its 1-based index or its name.</summary>
        [IndexerName("_Default")]
        Slide this[object Index] { get; }

        /// <summary>A new slide at Index (1 to Count + 1); the slides after it move down.</summary>
        Slide Add(int Index, PpSlideLayout Layout);

        Slide FindBySlideID(int SlideID);

        /// <summary>The slides named or numbered by Index (one or an array), or all of them.</summary>
        SlideRange Range([Optional] object Index);
    }

    public class SlidesClass : Slides
    {
        private readonly PresentationClass _presentation;
        internal readonly List<SlideClass> List = new List<SlideClass>();
        private int _lastSlideId = 255;

        internal SlidesClass(PresentationClass presentation)
        {
            _presentation = presentation;
        }

        public int Count => List.Count;

        [IndexerName("_Default")]
        public Slide this[object Index]
        {
            get
            {
                SlideClass found = Index is string name
                    ? List.Find(s => s.Name == name)
                    : Index is int position && position >= 1 && position <= Count ? List[position - 1] : null;
                return found ?? throw new COMException("No slide " + Index + ".");
            }
        }

        public Slide Add(int Index, PpSlideLayout Layout)
        {
            if (Index < 1 || Index > Count + 1)
                throw new COMException("Slides.Add: index " + Index + " is out of range.");
            var slide = new SlideClass(this, ++_lastSlideId, Layout);
            List.Insert(Index - 1, slide);
            return slide;
        }

        public SlideRange Range([Optional] object Index)
        {
            if (Index == null || Index == System.Type.Missing)
                return new SlideRangeClass(List.ToArray());
            var indexes = Index is System.Array array ? (System.Collections.IEnumerable)array : new[] { Index };
            var slides = new List<SlideClass>();
            foreach (var index in indexes)
                slides.Add((SlideClass)this[index]);
            return new SlideRangeClass(slides.ToArray());
        }

        public Slide FindBySlideID(int SlideID)
        {
            return List.Find(s => s.SlideID == SlideID) ?? throw new COMException("No slide has the ID " + SlideID + ".");
        }

        internal PresentationClass Presentation => _presentation;

        public IEnumerator GetEnumerator()
        {
            return List.ToArray().GetEnumerator();
        }
    }
}
