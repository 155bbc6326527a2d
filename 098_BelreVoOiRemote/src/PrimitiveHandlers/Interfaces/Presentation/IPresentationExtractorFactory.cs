/*
 * Creates an OfficeExtractor IPresentationExtractor for a given PowerPoint interop presentation.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core;
using PowerPointPresentation = Microsoft.Office.Interop.PowerPoint.Presentation;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation
{
    public interface IPresentationExtractorFactory
    {
        IPresentationExtractor CreateExtractor(PowerPointPresentation presentation);
    }
}
