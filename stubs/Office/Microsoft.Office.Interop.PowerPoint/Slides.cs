// Stands in for Office (PowerPoint): a presentation's slides, and the class behind it.
using System;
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

        /// <summary>A new slide at Index with the custom layout; the slides after it move down.</summary>
        Slide AddSlide(int Index, CustomLayout pCustomLayout);

        /// <summary>The slides named or numbered by Index (one or an array), or all of them.</summary>
        SlideRange Range([Optional] object Index);

        /// <summary>As the indexer, for callers that name the member.</summary>
        Slide Item(object Index);

        /// <summary>Copies of the slides on the clipboard at Index (-1: after the last slide).</summary>
        SlideRange Paste(int Index = -1);

        /// <summary>Copies of the slides SlideStart to SlideEnd (-1: the last) of the presentation file, after the
        /// slide at Index (0: before the first); how many were inserted.</summary>
        int InsertFromFile(string FileName, int Index, int SlideStart = 1, int SlideEnd = -1);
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

        public Slide AddSlide(int Index, CustomLayout pCustomLayout)
        {
            var layout = pCustomLayout as CustomLayoutClass ?? throw new COMException("Slides.AddSlide needs a layout of the presentation.");
            var slide = Add(Index, layout.Kind);
            slide.CustomLayout = layout;
            return slide;
        }

        public Slide Item(object Index) => this[Index];

        public SlideRange Paste(int Index = -1)
        {
            var clipboard = _presentation.App.SlideClipboard;
            if (clipboard == null || clipboard.Length == 0)
                throw new COMException("The clipboard holds no slides.");
            int at = Index < 0 ? Count + 1 : Index;
            var pasted = new List<SlideClass>();
            foreach (var slide in clipboard)
                pasted.Add(CopyAt(slide, at++));
            return new SlideRangeClass(pasted.ToArray());
        }

        public int InsertFromFile(string FileName, int Index, int SlideStart = 1, int SlideEnd = -1)
        {
            if (!System.IO.File.Exists(FileName))
                throw new COMException("The presentation file " + FileName + " can't be found.");
            var source = PresentationFile.Load(_presentation.App, FileName);
            int last = SlideEnd < 0 ? source.Slides.Count : SlideEnd;
            int at = Index + 1;
            for (int i = SlideStart; i <= last; i++)
                CopyAt((SlideClass)source.Slides[i], at++);
            return Math.Max(0, last - SlideStart + 1);
        }

        /// <summary>A copy of the slide right after it.</summary>
        internal SlideClass Duplicate(SlideClass source) => CopyAt(source, source.SlideIndex + 1);

        /// <summary>A copy of a slide of this or another presentation (its layout, name, shapes and tags) at the
        /// 1-based position Index; a slide of another presentation takes this one's layout of its kind.</summary>
        internal SlideClass CopyAt(SlideClass source, int Index)
        {
            var copy = (SlideClass)Add(Index, source.Layout);
            if (source.Slides == this)
                copy.CustomLayout = source.CustomLayout;
            foreach (ShapeClass shape in ((ShapesClass)source.Shapes).List)
                ((ShapesClass)copy.Shapes).AddCopy(shape);
            for (int i = 1; i <= source.Tags.Count; i++)
                copy.Tags.Add(source.Tags.Name(i), source.Tags.Value(i));
            return copy;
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
