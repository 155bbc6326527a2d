// Stands in for Office (PowerPoint): how a slide shows in a slide show, and the class behind it.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("9F1B4D7C-6A38-4E52-8B0D-3E7C2A9F5D16")]
    public interface SlideShowTransition
    {
        /// <summary>A hidden slide is skipped in a slide show.</summary>
        MsoTriState Hidden { get; set; }
    }

    public class SlideShowTransitionClass : SlideShowTransition
    {
        public MsoTriState Hidden { get; set; } = MsoTriState.msoFalse;
    }
}
