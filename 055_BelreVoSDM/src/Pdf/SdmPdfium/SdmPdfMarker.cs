using System.Drawing;
using System.Threading;
using PdfiumViewer;

namespace BelreVo.SDM.Pdf.SdmPdfium
{
    /// <summary>Overload to ensure we have distinct marker objects</summary>
    /// <remarks>
    /// We need this because PdfiumViewer uses a HashSet of the given markers. That effectively
    /// treats two markers with the same location and color as the same.
    /// 
    /// There's a workaround because overriding Equals and GetHashCode will fix the Contains, but
    /// remove will actually clear it since two markers will be equal. But then when the marker
    /// doesn't get removed, we would still need to call remove on the control and remove the
    /// highlight, so it ends up being pretty convoluted
    /// </remarks>
    public class SdmPdfMarker : PdfMarker
    {
        /// <summary>
        /// Gets a unique identifier for the given marker
        /// </summary>
        public int Id { get; private set; }

        /// <summary>
        /// Count contains a total number of SdmPdfMarkers
        /// </summary>
        private static int Count;

        /// <summary>
        /// Constructor passes params to base to set initial values and flags
        /// </summary>
        /// <param name="page">Page to highlight</param>
        /// <param name="bounds">Rectangle to highlight</param>
        /// <param name="color">Color of Highlight</param>
        /// <param name="rotation">Rotation of Highlight</param>
        public SdmPdfMarker(int page, RectangleF bounds, Color color, PdfRotation rotation) : this(page, bounds, color, Color.Transparent, 0f, rotation)
        {
        }

        /// <summary>
        /// Constructor passes params to base to set initial values and flags
        /// </summary>
        /// <param name="page">Page to highlight</param>
        /// <param name="bounds">Rectangle to highlight</param>
        /// <param name="color">Color of Highlight</param>
        /// <param name="borderColor">Color of the border</param>
        /// <param name="borderWidth">Width of the border</param>
        /// <param name="rotation">Rotation of Highlight</param>
        public SdmPdfMarker(int page, RectangleF bounds, Color color, Color borderColor, float borderWidth, PdfRotation rotation) : base(page, bounds, color, borderColor, borderWidth, rotation)
        {
            // Interlocked keeps ids distinct even when markers are built on several threads. The
            // first marker gets 1, ids only grow, and none is reused within the process. Two
            // markers with equal page, bounds and color still differ by Id.
            Id = Interlocked.Increment(ref Count);
        }
    }
}
