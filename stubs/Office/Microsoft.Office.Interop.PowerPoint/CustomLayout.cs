// Stands in for Office (PowerPoint): a layout of a slide master, and the class behind it. It is named for the kind of
// slide it lays out (Title, Text, Title only, Blank) and as large as the presentation's slides.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    /// <summary>
    /// Builds a master's layout for one slide kind: the name comes from the kind, the background is
    /// a fill resolved through the master's theme and set to Background1, and the size follows the
    /// presentation's page setup.
    /// </summary>
    [ComImport, Guid("C6F2A9D4-3B81-4E57-8A1C-0D5E7B3F9C62")]
    public interface CustomLayout
    {
        string Name { get; set; }
        string MatchingName { get; set; }
        ShapeRange Background { get; }
        MsoTriState DisplayMasterShapes { get; set; }
        MsoTriState FollowMasterBackground { get; set; }
        HeadersFooters HeadersFooters { get; }
        float Width { get; }
        float Height { get; }
        MsoTriState Preserved { get; set; }
        Shapes Shapes { get; }
    }

    public class CustomLayoutClass : CustomLayout
    {
        private readonly PresentationClass _presentation;

        internal CustomLayoutClass(PresentationClass presentation, MasterClass master, PpSlideLayout kind)
        {
            _presentation = presentation;
            Kind = kind;
            Name = kind == PpSlideLayout.ppLayoutTitle ? "Title"
                : kind == PpSlideLayout.ppLayoutText ? "Text"
                : kind == PpSlideLayout.ppLayoutTitleOnly ? "Title only" : "Blank";
            var theme = (OfficeThemeClass)master.Theme;
            var fill = new FillFormatClass(0, theme.Resolve);
            fill.ForeColor.ObjectThemeColor = MsoThemeColorIndex.msoThemeColorBackground1;
            Background = new ShapeRangeClass(fill);
            Shapes = new ShapesClass(this, theme.Resolve);
        }

        internal PpSlideLayout Kind { get; }

        public string Name { get; set; }
        public string MatchingName { get; set; } = "";
        public ShapeRange Background { get; }
        public MsoTriState DisplayMasterShapes { get; set; } = MsoTriState.msoTrue;
        public MsoTriState FollowMasterBackground { get; set; } = MsoTriState.msoTrue;
        public HeadersFooters HeadersFooters { get; } = new HeadersFootersClass();
        public float Width => _presentation.PageSetup.SlideWidth;
        public float Height => _presentation.PageSetup.SlideHeight;
        public MsoTriState Preserved { get; set; } = MsoTriState.msoFalse;
        public Shapes Shapes { get; }
    }
}
