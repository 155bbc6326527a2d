/*
 * Brings an open presentation's window forward. The caller must name the presentation. The locator
 * resolves it without an active-presentation fallback, and its first window is activated. Three
 * failures are thrown rather than returned: a null reference, no matching presentation, and a
 * presentation without windows.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental
{
    public class ActivatePresentationHandler : IPrimitiveHandler
    {
        private readonly IPresentationByRefLocator _presentationLocator;

        public string Name => "presentation.experimental.activatePresentation";

        public ActivatePresentationHandler(IPresentationByRefLocator presentationLocator)
        {
            _presentationLocator = presentationLocator ?? throw new ArgumentNullException(nameof(presentationLocator));
        }

        public void Invoke(PresentationRef presentationRef)
        {
            if (presentationRef == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(presentationRef));
            }

            // FindByRefOrNull is used here, so a reference that matches nothing ends in the
            // not-found exception below.
            var presentation = _presentationLocator.FindByRefOrNull(presentationRef);
            if (presentation == null)
            {
                throw new PowerPointPresentationNotFoundException();
            }

            // Null and empty window collections are both rejected because the indexing below needs
            // at least one window. PowerPoint collections are one-based, so index 1 is the first.
            if (presentation.Windows?.Count == 0 || presentation.Windows == null)
            {
                throw PowerPointPresentationNotFoundException.ForPresentationHasNoOpenWindows();
            }

            // Get the first (and usually only) window and activate it
            presentation.Windows[1].Activate();
        }
    }
}
