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
        Tags Tags { get; }

        /// <summary>Writes a picture of the slide. The stand-in renders nothing: the picture is blank, of the
        /// slide's size or of the size asked for.</summary>
        void Export(string FileName, string FilterName, int ScaleWidth = 0, int ScaleHeight = 0);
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
        public Tags Tags { get; } = new TagsClass();

        public void Export(string FileName, string FilterName, int ScaleWidth = 0, int ScaleHeight = 0)
        {
            var setup = Slides.Presentation.PageSetup;
            int width = ScaleWidth > 0 ? ScaleWidth : (int)setup.SlideWidth;
            int height = ScaleHeight > 0 ? ScaleHeight : (int)setup.SlideHeight;
            using (var picture = new System.Drawing.Bitmap(width, height))
            {
                using (var graphics = System.Drawing.Graphics.FromImage(picture))
                    graphics.Clear(System.Drawing.Color.White);
                var format = string.Equals(FilterName, "jpg", System.StringComparison.OrdinalIgnoreCase) ? System.Drawing.Imaging.ImageFormat.Jpeg : System.Drawing.Imaging.ImageFormat.Png;
                picture.Save(FileName, format);
            }
        }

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
