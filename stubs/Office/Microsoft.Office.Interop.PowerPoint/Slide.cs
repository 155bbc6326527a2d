// Stands in for Office (PowerPoint): a slide and its shapes, and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("1C4B4651-5086-4576-93CB-F32593E774A7")]
    public interface _Slide
    {
        /// <summary>The slide's ID, unique in its presentation and kept while slides move.</summary>
        int SlideID { get; }

        /// <summary>The slide's 1-based position.</summary>
        int SlideIndex { get; }

        int SlideNumber { get; }
        string Name { get; set; }
        PpSlideLayout Layout { get; set; }
        Shapes Shapes { get; }
        dynamic Parent { get; }
        void Select();
        void Delete();
    }

    [ComImport, Guid("B2063E8F-1514-45DE-9B10-4260FAC5038F")]
    public interface Slide : _Slide
    {
    }

    public class SlideClass : Slide
    {
        internal readonly SlidesClass Slides;

        internal SlideClass(SlidesClass slides, int slideId, PpSlideLayout layout)
        {
            Slides = slides;
            SlideID = slideId;
            Layout = layout;
            Name = "Slide" + slideId;
            Shapes = new ShapesClass(this);
        }

        public int SlideID { get; }
        public int SlideIndex => Slides.List.IndexOf(this) + 1;
        public int SlideNumber => SlideIndex;
        public string Name { get; set; }
        public PpSlideLayout Layout { get; set; }
        public Shapes Shapes { get; }
        public dynamic Parent => Slides.Presentation;

        public void Select()
        {
            Slides.Presentation.Window.SelectionObject.SelectSlide(this);
        }

        public void Delete()
        {
            Slides.List.Remove(this);
            Slides.Presentation.Window.SelectionObject.Forget(this);
        }
    }
}
