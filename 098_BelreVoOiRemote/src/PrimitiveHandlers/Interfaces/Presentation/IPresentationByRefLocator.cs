/*
 * Resolves a PresentationRef to a PowerPoint presentation. As their names state, one method falls
 * back to the active presentation and the other returns null when nothing matches.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using PowerPointPresentation = Microsoft.Office.Interop.PowerPoint.Presentation;

namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation
{
    public interface IPresentationByRefLocator
    {
        PowerPointPresentation FindByRefOrActive(PresentationRef presentationRef);

        PowerPointPresentation FindByRefOrNull(PresentationRef presentationRef);
    }
}
