/*
 * Turns a slide, a slide range or a whole presentation into a byte array. The image export takes
 * optional scale sizes that default to zero.
 */
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.PowerPoint.Interfaces
{
    public interface IPowerPointExporter
    {
        byte[] ExportSlideAsBytes(Slide slide);

        byte[] ExportSlidesAsBytes(SlideRange slides);

        byte[] ExportPresentationAsBytes(Presentation presentation);

        byte[] ExportSlideImageAsBytes(Slide slide, int scaleWidth = 0, int scaleHeight = 0);
    }
}
