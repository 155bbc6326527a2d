/*
 * Exposes presentation.getSlideSetup, returning the SlideSetup from the presentation operations
 * service unchanged. No presentation reference is accepted, so the service chooses the
 * presentation.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.OiRemote.PowerPoint.Models;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    public partial class GetSlideSetupHandler : IPrimitiveHandler
    {
        private readonly IPowerPointPresentationOperations _presentationOperations;

        public string Name => "presentation.getSlideSetup";

        public GetSlideSetupHandler(IPowerPointPresentationOperations presentationOperations)
        {
            _presentationOperations = presentationOperations ??
                                      throw new ArgumentNullException(nameof(presentationOperations));
        }

        public SlideSetup Invoke()
        {
            // Any exception from the service propagates to the caller.
            return _presentationOperations.GetSlideSetup();
        }
    }
}
