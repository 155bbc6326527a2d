// Stands in for Office (PowerPoint): a presentation's slide size (a 16:9 slide by default), and the class behind it.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("3F8B1E27-94C6-4A0D-B5E2-8C7A1D03F694")]
    public interface PageSetup
    {
        float SlideWidth { get; set; }
        float SlideHeight { get; set; }
    }

    public class PageSetupClass : PageSetup
    {
        public float SlideWidth { get; set; } = 960;
        public float SlideHeight { get; set; } = 540;
    }

    [ComImport, Guid("C4D7A2E9-06B3-4F18-9E5C-7A2B1D8F0E36")]
    public interface DefaultWebOptions
    {
        Microsoft.Office.Core.MsoTriState UpdateLinksOnSave { get; set; }
    }

    public class DefaultWebOptionsClass : DefaultWebOptions
    {
        public Microsoft.Office.Core.MsoTriState UpdateLinksOnSave { get; set; } = Microsoft.Office.Core.MsoTriState.msoTrue;
    }
}
