/*
 * Exposes presentation.getOpenPresentations. It returns the sequence from the presentation
 * operations service's GetOpenPresentations as is, without copying, filtering or materializing it,
 * so any deferred enumeration runs only when the caller iterates.
 */
using System;
using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.OiRemote.PowerPoint.Models;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    public partial class GetOpenPresentationsHandler : IPrimitiveHandler
    {
        private readonly IPowerPointPresentationOperations _presentationOperations;

        public string Name => "presentation.getOpenPresentations";

        public GetOpenPresentationsHandler(IPowerPointPresentationOperations presentationOperations)
        {
            _presentationOperations = presentationOperations ?? throw new System.ArgumentNullException(nameof(presentationOperations));
        }

        public IEnumerable<OIRemotePresentation> Invoke()
        {
            // No presentation reference is taken, and exceptions from the service propagate
            // unchanged.
            return _presentationOperations.GetOpenPresentations();
        }
    }
}
