// Stands in for Office (PowerPoint): a slide and its shapes, its layout, background, notes and headers; and the class
// behind it.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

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
        CustomLayout CustomLayout { get; set; }
        Design Design { get; }
        Master Master { get; }

        /// <summary>The slide's own background; it shows when the slide doesn't follow the master's.</summary>
        ShapeRange Background { get; }

        MsoTriState FollowMasterBackground { get; set; }
        MsoTriState DisplayMasterShapes { get; set; }
        HeadersFooters HeadersFooters { get; }

        /// <summary>The slide's notes page, as a range of one slide.</summary>
        SlideRange NotesPage { get; }

        SlideShowTransition SlideShowTransition { get; }
        Tags Tags { get; }

        /// <summary>Writes a picture of the slide. The stand-in renders nothing: the picture is blank, of the
        /// slide's size or of the size asked for.</summary>
        void Export(string FileName, string FilterName, int ScaleWidth = 0, int ScaleHeight = 0);

        dynamic Parent { get; }
        void Select();
        void Delete();

        /// <summary>Copies the slide right after it; the copy, as a range of one slide.</summary>
        SlideRange Duplicate();

        Application Application { get; }

        /// <summary>Puts the slide on the application's clipboard, for Slides.Paste.</summary>
        void Copy();

        /// <summary>As Copy, and removes the slide.</summary>
        void Cut();

        /// <summary>Moves the slide to the 1-based position toPos.</summary>
        void MoveTo(int toPos);
    }

    [ComImport, Guid("B2063E8F-1514-45DE-9B10-4260FAC5038F")]
    public interface Slide : _Slide
    {
    }

    public class SlideClass : Slide
    {
        internal readonly SlidesClass Slides;
        private SlideRangeClass _notesPage;
        private CustomLayoutClass _customLayout;

        internal SlideClass(SlidesClass slides, int slideId, PpSlideLayout layout)
        {
            Slides = slides;
            SlideID = slideId;
            Layout = layout;
            Name = "Slide" + slideId;
            Shapes = new ShapesClass(this);
            var background = new FillFormatClass(0, slides.Presentation.Theme);
            background.ForeColor.ObjectThemeColor = MsoThemeColorIndex.msoThemeColorBackground1;
            Background = new ShapeRangeClass(background);
        }

        public int SlideID { get; }
        public int SlideIndex => Slides.List.IndexOf(this) + 1;
        public int SlideNumber => SlideIndex;
        public string Name { get; set; }
        public PpSlideLayout Layout { get; set; }
        public Shapes Shapes { get; }

        /// <summary>The layout set on the slide, or else the master's layout for the slide's kind.</summary>
        public CustomLayout CustomLayout
        {
            get => _customLayout ?? ((CustomLayoutsClass)Master.CustomLayouts).For(Layout);
            set => _customLayout = (CustomLayoutClass)value;
        }

        public Design Design => Slides.Presentation.DesignList.List[0];
        public Master Master => Design.SlideMaster;
        public ShapeRange Background { get; }
        public MsoTriState FollowMasterBackground { get; set; } = MsoTriState.msoTrue;
        public MsoTriState DisplayMasterShapes { get; set; } = MsoTriState.msoTrue;
        public HeadersFooters HeadersFooters { get; } = new HeadersFootersClass();

        public SlideRange NotesPage => _notesPage ?? (_notesPage = new SlideRangeClass(new[] { new SlideClass(Slides, 0, PpSlideLayout.ppLayoutBlank) { Name = "Notes" + SlideID } }));

        public SlideShowTransition SlideShowTransition { get; } = new SlideShowTransitionClass();
        public Tags Tags { get; } = new TagsClass();
        public dynamic Parent => Slides.Presentation;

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

        public SlideRange Duplicate()
        {
            return new SlideRangeClass(new[] { Slides.Duplicate(this) });
        }

        public Application Application => Slides.Presentation.App;

        public void Copy()
        {
            Slides.Presentation.App.SlideClipboard = new[] { this };
        }

        public void Cut()
        {
            Copy();
            Delete();
        }

        public void MoveTo(int toPos)
        {
            if (toPos < 1 || toPos > Slides.Count)
                throw new COMException("Slide.MoveTo: position " + toPos + " is out of range.");
            Slides.List.Remove(this);
            Slides.List.Insert(toPos - 1, this);
        }

        public void Delete()
        {
            Slides.List.Remove(this);
            Slides.Presentation.Window.SelectionObject.Forget(this);
        }
    }
}
